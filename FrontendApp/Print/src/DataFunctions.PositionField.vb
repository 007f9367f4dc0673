' Builds HTML table markup for the print forms: the page-break block that closes one page and
' opens the next, and the TD cell for one content field of a form member. msGetPageBreakTop closes
' the nested tables of the current page, adds footer and bottom-margin rows, writes a page-break
' style and opens the next page's main table sized from the form's PageSize and Margins.
' msGetPositionField reads a cell's ActionText and Params by MemberID/Row/Col, runs the content
' through insertion, SQL, condition and format steps chosen by action ID and data-source mode, and
' wraps it in a sized TD. mbCheckPosFieldDisplay and mbCheckTextChangeFieldDisplay decide whether
' a cell shows its content. The two builders share mbDisableDocumentHeight: the page break sets it
' and the next displayed cell clears it.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.VarTypeFunctions
Imports dorrador.Sys.Tools.ObjTypeFunctions
Imports dorrador.BusinessTier.Forms
Imports dorrador.BusinessTier.SalesOrders
Imports dorrador.BusinessTier.PurchaseOrders
Imports dorrador.BusinessTier.Main
Imports dorrador.BusinessTier.Reporting
Imports dorrador.FrontendApp.Sales.Tools
Imports dorrador.Sys.Data.Quicksearch

Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Tools.Collections

Partial Public Class DataFunctions
    'Ein Objekt für Rohrdaten

    'Recordsets für Reportdaten

    Private Function msGetPageBreakTop(ByVal nMemberId As Integer, ByVal sFormID As String, ByVal sPreview As String, Optional ByVal bIncPageCounter As Boolean = False) As String
        ' Returns markup that starts with "</TD></TR>" to close the caller's open cell and ends
        ' with an open "<TR><TD>", so the caller keeps writing cell content straight into the
        ' first body row of the new page.
        Dim sRet As String = ""
        Dim sFooterHTML As String = ""

        Dim sWhere As String
        Dim sSQL As String

        Dim sBBMargin As String
        Dim sBottomMargin As String
        Dim sPageHeight As String
        Dim sTopMargin As String
        Dim sLeftMargin As String
        Dim sRightMargin As String

        Dim sPageSizeWidth As String
        Dim sPageWidth As String
        Dim sLengthUnit As String

        Dim sFormIDValue As String
        ' The form ID is normalised through an integer conversion, so the value placed in every
        ' FormID filter below is numeric text.
        sFormIDValue = gsCStr(glCInt(sFormID))

        '******************************** Footer Section ****************************
        sWhere = "MemberID=" & dorrador.Sys.Tools.DataTypeFunctions.gsCStr(nMemberId) & " AND Row=1"

        sSQL = "SELECT MAX(COL) As MaxCol FROM tdPrintFormsMemberContent " & _
                    " WHERE " & sWhere & " ORDER BY MaxCol "

        Dim rsTest As dorrador.Sys.Data.Recordset
        rsTest = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(moClientInfo, sSQL)

        '******************************** Footer Section ****************************
        Dim rsFooter As Recordset
        Dim sFooterSQL As String


        ' Picks the first member of type 5 by Sequence for the form. The footer HTML stays empty
        ' if no such member exists.
        sFooterSQL = "SELECT TOP 1 tdPrintFormMembers.MemberID FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " & _
                        " WHERE FormID=" & sFormIDValue & _
                        " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " & _
                        " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " & _
                        " AND tdPrintFormsMemberTypes.MemberTypeID=5 ORDER by Sequence"
        rsFooter = DataMethods.grsGetDBRecordsetDirect(moClientInfo, sFooterSQL)

        Do Until rsFooter.EOF
            sFooterHTML = gsGetSectionHTML(moClientInfo, rsFooter.Fields("MemberID").lValue, sFormID, sPreview) & vbCrLf
            rsFooter.MoveNext()
        Loop
        rsFooter.Close()

        '******************************** End Footer Section ************************
        sRet = sRet & vbCrLf & "</TABLE>" & vbCrLf
        sRet = sRet & vbCrLf & "</TD></TR>" & vbCrLf
        sRet = sRet & vbCrLf & "</TABLE>" & vbCrLf
        sRet = sRet & vbCrLf & "</TD>" & vbCrLf
        sRet = sRet & vbCrLf & "</TR>" & vbCrLf
        '******************************** Footer Section ****************************
        sLengthUnit = "cm"
        ' PageSize is a ";"-separated value: field 1 is the width and field 2 the height. Comma
        ' decimals become dots and "cm" is added. A value with fewer than three fields makes the
        ' index throw.
        sPageSizeWidth = Split(gsGetDBValue(moClientInfo, "PageSize", "tdPrintForms", "FormID=" & sFormIDValue), ";")(1)

        sPageWidth = Replace(sPageSizeWidth, ",", ".") & sLengthUnit

        sPageHeight = Replace(Split(gsGetDBValue(moClientInfo, "PageSize", "tdPrintForms", "FormID=" & sFormIDValue), ";")(2), ",", ".") & sLengthUnit

        'Seitenränder holen
        Dim sPageMargins As String
        Dim sTagDelimiter As String

        ' Margins holds left, right, top and bottom in fields 0 to 3, and field 4 holds the unit
        ' text, which is appended to each margin. Fewer than five fields makes the Split index
        ' throw.
        sPageMargins = gsGetDBValue(moClientInfo, "Margins", "tdPrintForms", "FormID=" & sFormIDValue)
        sTagDelimiter = Split(sPageMargins, ";")(4)
        sLeftMargin = Replace(Split(sPageMargins, ";")(0) & sTagDelimiter, ",", ".")
        sRightMargin = Replace(Split(sPageMargins, ";")(1) & sTagDelimiter, ",", ".")
        sTopMargin = Replace(Split(sPageMargins, ";")(2) & sTagDelimiter, ",", ".")
        sBottomMargin = Replace(Split(sPageMargins, ";")(3) & sTagDelimiter, ",", ".")
        ' The footer cell width is page width minus both margins. Left(...,Len-2) removes a
        ' two-character unit before parsing. Example: width "21,0" and margins "2,0;2,0;...;cm"
        ' give "2.0cm" each, so 21-2-2 = 17 and the result is "17cm".
        sBBMargin = Replace(gsCStr(myVal(Replace(sPageSizeWidth, ",", ".")) - myVal(Replace(Left(sLeftMargin, Len(sLeftMargin) - 2), ",", ".")) - myVal(Replace(Left(sRightMargin, Len(sRightMargin) - 2), ",", "."))) & sLengthUnit, ",", ".")
        '********** Close page with footer row in main table and fill bottom margin *********
        sRet = sRet & vbCrLf & vbCrLf & "<!--  ######## Footer Row ####### -->" & vbCrLf & _
                        "<TR id='PageFooter' height=*  " & IIf(sPreview = "1" & True, "BGColor='#cccccc'", "") & ">" & vbCrLf & _
                            "<TD  CELLSPACING='0' CELLPADDING='0' " & IIf(sPreview = "1" & True, "BGColor='#cccccc'", "") & " style='width:100%;padding-left:" & sLeftMargin & ";padding-right:" & sRightMargin & ";padding-top:0;padding-bottom:0' > " & vbCrLf & _
                                "<Table 1border height=100% width=100%  CELLSPACING='0' CELLPADDING='0'>" & vbCrLf & _
                                    "<TR><TD 1bgcolor=white align=center style='width:" & sBBMargin & ";'>" & sFooterHTML & "</TD></TR>" & vbCrLf & _
                                "</Table>" & vbCrLf & _
                            "</TD></TR>" & vbCrLf & _
                        "<!--  ######## End Footer ####### -->" & vbCrLf


        ' The bottom-margin row takes the bottom margin as its height. In preview (sPreview
        ' numerically above 0) it gets a non-breaking space, so the cell is not empty.
        sRet = sRet & vbCrLf & vbCrLf & _
                        "<TR id='BottomMargin' style='height:" & sBottomMargin & "' " & IIf(sPreview = "1" & True, "BGColor='#cccccc'", "") & ">" & vbCrLf & _
                        "<TD>" & IIf(gcCCur(sPreview) > 0, "&nbsp;", "") & "</TD></TR>" & vbCrLf

        '*************************  Close main table ****************************************8
        sRet = sRet & vbCrLf & "</TABLE><!--  ######## Close Main Table ####### -->" & vbCrLf
        ' The Open Main Table marker comes straight after the close marker, so page boundaries in
        ' the output can be found by these two comment strings.
        sRet = sRet & "<!--  ######## Open Main Table ####### -->" & vbCrLf
        ' Exactly one page-break style is written. Without mbForceIE6PB a 1px DIV carries
        ' PAGE-BREAK-AFTER; with it the next main table carries PAGE-BREAK-BEFORE instead.
        ' PAGE-BREAK-AFTER opens the style, as glConvertBatchToServerprint looks for
        ' "style='PAGE-BREAK-AFTER".
        If mbForceIE6PB = False Then
            sRet = sRet & "<DIV style='PAGE-BREAK-AFTER: always;height:1px;width:100%;overflow:hidden;'></DIV>"
        End If


        '****************** Start  Initialize next main table *********************************8
        sRet = sRet & "<TABLE  " & IIf(sPreview = "1" & True, "BGColor='#cccccc'", "") & _
                        "style='" & IIf(mbForceIE6PB = True, "PAGE-BREAK-BEFORE: always;", "") & _
                        "width:" & sPageWidth & ";height:" & sPageHeight & ";' " & _
                        "CELLSPACING='0' CELLPADDING='0'>" & vbCrLf

        ' The first row of the new page is 10% of its height and carries the top margin as
        ' padding. Below it, the three nested tables are left open for the page header sections
        ' and the caller's rows.
        sRet = sRet & "<TR style='height:10%'>" & vbCrLf
        sRet = sRet & "<TD style='width:100%;padding-left:" & sLeftMargin & ";padding-right:" & sRightMargin & ";padding-top:" & sTopMargin & ";padding-bottom:0' >" & vbCrLf
        sRet = sRet & "<TABLE bgcolor=white height='100%' width='100%' 1CELLSPACING='0' 1CELLPADDING='0'>" & vbCrLf
        sRet = sRet & "<TR><TD>" & vbCrLf
        sRet = sRet & "<TABLE  bgcolor=white  1border height='100%' width='100%' CELLSPACING='0' CELLPADDING='0' " & msFormSTDFontSize & ">" & vbCrLf

        ' msGetPositionField skips adding an image height while this flag is True, and resets it
        ' to False after the next cell it displays. That stops the document image height from
        ' being applied right after a page break.
        mbDisableDocumentHeight = True
        sRet = sRet & msGetPageHeaderSections(nMemberId, sFormID, sPreview)


        rsTest.Close()
        ' The member that caused the break is recorded in shared state for use outside this
        ' method.
        msCurrMemberID = gsCstr(nMemberId)

        msGetPageBreakTop = "</TD></TR>" & _
                            sRet & "<TR " & msFormSTDFontSize & "  " & msFormFontFamily & " ><TD>"

        ' The page counter only advances when the caller asks for it. Other page breaks produced
        ' this way do not change the count.
        If bIncPageCounter = True Then mnPageCounter = mnPageCounter + 1

    End Function


    'Aufbauen eines TD Feldes (Zelle) für das Reporting
    Private Function msGetPositionField(ByRef oClientInfo As dorrador.Sys.Data.ClientInfo, ByRef nMemberId As Integer, ByRef nMemberTypeID As Integer, ByRef nRow As Integer, ByRef nCol As Integer, ByRef nActionID As Integer) As String
        'Beim aufbauen der Row alle Zellen einlesen und aufbauen
        Dim sWhere As String
        ' Builds one TD for the cell at nMemberId/nRow/nCol: it loads text and Params from the
        ' cached content table, translates, sizes, filters by display rules and processes by
        ' nActionID. Any exception is logged and rethrown to the caller.
        Dim sColHTML As String
        Dim sCellContent As String

        Dim sCellWidth As String        'inhaltliche Feldbreite nach Projektierung ohne Links und rechts
        Dim sCellHeight As String       'inhaltliche Feldhöhe nach Projektierung ohen Oben und unten
        Dim sCurrPadding As String
        Dim sCellTDStyle As String

        Dim bClipContent As Boolean
        Dim bIsCrossTextBlock As Boolean

        Dim sCellContentBuffer As String       'Wird beim Einlesen der Zellparameter befüllt bsw. Buffer für Parameter
        Dim sMessyCellContent As String

        Dim bNoExecuteSql As Boolean
        Dim dCrossWidth As Double

        sColHTML = ""
        sCellContent = ""
        sWhere = ""
        sCellTDStyle = ""
        bClipContent = False
        ' Cross-text-block mode is decided once per call from the form ID. It switches on the
        ' width "*" handling, the spanned row-height DIV and the single-image height insertion
        ' below.
        bIsCrossTextBlock = Me.mbCheckGeneralHeightClipping(oClientInfo, dorrador.Sys.Tools.DataTypeFunctions.glCInt(msFormID))
        sCellContentBuffer = ""
        sMessyCellContent = ""
        bNoExecuteSql = False

        Dim sCellID As String = ""
        ' In edit mode every cell, including hidden ones, gets a tooltip, a double-click handler
        ' that passes member, row and column to mPrintVariantsEditField, and a hover border.
        If bEditMode = True Then
            sCellID = " title='" & gsTranslate(oClientInfo, "Doppelklick zum Bearbeiten") & "'  " & _
            "ondblclick='mPrintVariantsEditField(" & nMemberId & "," & nRow & "," & nCol & ")' " & _
             " onMouseOver='this.style.border=""1px inset""' onMouseOut='this.style.border=""""' "
        End If


        Try

            '********************** Aktuellen Zellinhalt holen **********************************************************************8
            sWhere = "MemberID=" & dorrador.Sys.Tools.DataTypeFunctions.gsCStr(nMemberId) & _
                     " AND Row=" & dorrador.Sys.Tools.DataTypeFunctions.gsCStr(nRow) & _
                     " AND Col=" & dorrador.Sys.Tools.DataTypeFunctions.gsCStr(nCol)
            ' This filter selects a single cell. The Params lookup below reuses it, and it is only
            ' rebuilt later for the row-span lookups.
            sCellContent = gsGetDBValueCache(oClientInfo, "ActionText", "tdPrintFormsMemberContent", sWhere)

            ' The translation language depends on mode: Order takes the dynamic order member's
            ' Language, Report uses no explicit language, and Reminder reads Language from the
            ' header recordset. A failure there is ignored and leaves the text untranslated.
            If mbTranslateText = True And glDataSourceMode = wfDesignModeEnum.Order Then
                sCellContent = gsTranslateActionText(oClientInfo, sCellContent, oDynOrderMember.sProp("Language", ""))
            ElseIf mbTranslateText = True And glDataSourceMode = wfDesignModeEnum.Report Then
                sCellContent = gsTranslateActionText(oClientInfo, sCellContent)
            ElseIf mbTranslateText = True And glDataSourceMode = wfDesignModeEnum.Reminder Then
                Try
                    sCellContent = gsTranslateActionText(oClientInfo, sCellContent, moHeaderRs.Item("Language").sValue)
                Catch ex As Exception
                End Try
            End If

            sCellContentBuffer = dorrador.Sys.Data.DataMethods.gsGetDBValueCache(oClientInfo, "Params", "tdPrintFormsMemberContent", sWhere)

            'Wir verwenden aktuell den Sitebreite und Sitehöhe als Definition des Zellinhalts  bzw. Formatieurng
            sCellWidth = gsGetTagValue(sCellContentBuffer, "ColWidth")
            sCellHeight = gsGetTagValue(sCellContentBuffer, "RowHeight")

            If bIsCrossTextBlock = True Then

                ' A plain "*" width is passed through as WIDTH:*. A width that contains "*"
                ' together with other terms has the star replaced by the integer cross width, and
                ' the expression goes to mdGetSpanSumValue. Example: "10+*" with a cross width of
                ' 35 becomes "10+35" before that call.
                If sCellWidth = "*" Then
                    sCellTDStyle = " Style='HEIGHT:" & sCellHeight & "cm;WIDTH:*;' "
                Else
                    If InStr(1, sCellWidth, "*") > 0 Then
                        Dim nMaxWidth As Double
                        nMaxWidth = mnGetCrossWidth(nMemberId, nCol, nRow)
                        sCellWidth = Replace(sCellWidth, "*", glCInt(nMaxWidth))
                        sCellWidth = gsCstr(mdGetSpanSumValue(sCellWidth))
                    End If

                    sCellTDStyle = " Style='HEIGHT:" & sCellHeight & "cm;WIDTH:" & glCInt(sCellWidth) & "%;' "


                End If
            Else
                sCellTDStyle = " Style='HEIGHT:" & sCellHeight & "cm;WIDTH:" & sCellWidth & "%;' "
            End If


            'Achtung NOSQLEXecute muss early angerufen werden
            bNoExecuteSql = gbCBool(gsGetTagValue(sCellContentBuffer, "NoSQLExecute"))

            Dim sUncFieldContent As String = "" 'gesammelter CellContent mit Bildern etc.. Quasi der fertig aufbereitete Inhalt

            'Prüfen ob Feld angezeigt werden soll (Summenfeld etc.)
            If mbCheckPosFieldDisplay(sCellContentBuffer) = True Then
                'Daten überprüfen - verändern etc..
                If nRow = 1 And nMemberTypeID = 99 Then     '99=POS
                    Select Case nActionID
                        Case 0      'Alles tun ausser Aktion aufrufen
                            sUncFieldContent = sCellContent
                        Case Else
                            If bIsCrossTextBlock = True Then
                                sMessyCellContent = msInsertData(sCellContent)

                                If bNoExecuteSql = False Then sMessyCellContent = msExecuteSQL(sMessyCellContent)
                                If bNoExecuteSql = False Then sMessyCellContent = ToolFunctions.gsCheckConditions(oClientInfo, sMessyCellContent)

                                sUncFieldContent = sMessyCellContent
                            Else
                                sUncFieldContent = sCellContent
                            End If
                    End Select
                Else
                    ' Outside that case only action IDs above 100 produce content. Any other ID
                    ' leaves sUncFieldContent empty, so the cell body is blank.
                    Select Case nActionID
                        Case Is > 100
                            sMessyCellContent = sCellContent
                            'Ist TextImage etc.
                            If mbCalculateBarcodes = True Then
                                sMessyCellContent = ToolFunctions.gsFillBarcodes(oClientInfo, sMessyCellContent)
                            End If

                            If mbCalculateTextImages = True Then
                                sMessyCellContent = ToolFunctions.gsFillTextImages(oClientInfo, sMessyCellContent)
                            End If

                            sMessyCellContent = msInsertData(sMessyCellContent)
                            If bNoExecuteSql = False Then sMessyCellContent = msExecuteSQL(sMessyCellContent)
                            If bNoExecuteSql = False Then sMessyCellContent = ToolFunctions.gsCheckConditions(oClientInfo, sMessyCellContent)
                            If bNoExecuteSql = False Then sMessyCellContent = ToolFunctions.gsCheckFormats(oClientInfo, sMessyCellContent)
                            If bNoExecuteSql = False Then sMessyCellContent = msSearchGlobalParams(sMessyCellContent)

                            sUncFieldContent = sMessyCellContent
                    End Select
                End If

                ' The configured document image height is added as an inline height in cm plus an
                ' AutomaticImgHeight marker. In cross-text-block mode only the first "<IMG " is
                ' changed, and it is skipped if that tag contains getBarcode or getTextImage.
                ' Otherwise every "<IMG " occurrence is changed.
                If mbDisableDocumentHeight = False And msPosDocumentHeight <> "" Then
                    If bIsCrossTextBlock = True Then
                        Dim tmppos As Integer
                        Dim nImgStartPos As Integer
                        Dim nImgStopPos As Integer
                        tmppos = 0
                        nImgStartPos = 0
                        nImgStopPos = 0

                        nImgStartPos = InStr(tmppos, sUncFieldContent, "<IMG ", False)

                        If nImgStartPos > 0 Then
                            nImgStopPos = InStr(nImgStartPos, sUncFieldContent, ">")
                            If nImgStopPos > 0 Then
                                If InStr(1, Mid(sUncFieldContent, nImgStartPos, nImgStopPos - nImgStartPos), "getBarcode") > 0 _
                                Or InStr(1, Mid(sUncFieldContent, nImgStartPos, nImgStopPos - nImgStartPos), "getTextImage") > 0 Then

                                Else
                                    ' The original text after "<IMG " (5 characters) is kept, so
                                    ' the new attributes sit between the tag name and the existing
                                    ' attributes.
                                    sUncFieldContent = Left(sUncFieldContent, nImgStartPos - 1) & "<IMG AutomaticImgHeight style='height:" & msPosDocumentHeight & "cm' " & Mid(sUncFieldContent, nImgStartPos + 5)
                                End If
                            End If
                            tmppos = nImgStartPos + 1

                        End If
                    Else
                        sUncFieldContent = Replace(sUncFieldContent, "<IMG ", "<IMG AutomaticImgHeight style='height:" & msPosDocumentHeight & "cm' ", False)
                    End If
                End If

                ' This is reset whether or not an image height was applied, so the suppression set
                ' by msGetPageBreakTop lasts for exactly one displayed cell.
                mbDisableDocumentHeight = False


                bClipContent = gbCBool(gsGetTagValue(sCellContentBuffer, "Clip"))

                ' A custom maximum text height set from outside is used once as the calculated
                ' offset height and then cleared. Without it, mbCheckIsMaxFieldText is called with
                ' the processed content and its return value is discarded.
                If mdCustomMaxTextFieldHeight > 0 Then
                    'Standardwert der von Objektseite kommt ....
                    mdCalculatedMaxOffsetHeight = mdCustomMaxTextFieldHeight
                    mdCustomMaxTextFieldHeight = 0
                Else
                    Call mbCheckIsMaxFieldText(nMemberId, nRow, nCol, nActionID, sMessyCellContent, sCellContentBuffer)
                End If


                If bIsCrossTextBlock = True Then
                    Dim sSpannedRowHeight As String

                    sCurrPadding = Replace(gsGetTagValue(sCellContentBuffer, "CellPadding"), ",", ".")

                    ' With no calculated offset height, the DIV height comes from RowHeight alone,
                    ' and a trailing "+" pulls in the heights of the following rows. With an
                    ' offset height, it is offset plus cell height.
                    If gcCCur(mdCalculatedMaxOffsetHeight) = 0 Then
                        'Wenn kein Inhalt (Adresse in einem Methoden.gerät) keine Offsetheight wenn inhalt loop schon vorher

                        Dim sRowHeight As String
                        sRowHeight = ""
                        sRowHeight = Replace(gsGetTagValue(sCellContentBuffer, "RowHeight"), ",", ".")

                        ' "++" is collapsed to one "+" so that joining the next row's height
                        ' cannot produce a doubled operator.
                        sRowHeight = Replace(sRowHeight, "++", "+")
                        If InStr(1, sRowHeight, "+") > 0 Then
                            Try
                                If Right(sRowHeight, 1) = "+" Then
                                    Dim nSpan As Integer
                                    Dim lCount As Integer
                                    nSpan = 0
                                    lCount = 0

                                    ' Row spanning example: RowHeight "1.5+" with RowSpan 3
                                    ' appends row nRow+1 ("0.8") to give "1.5+0.8". The loop then
                                    ' adds nRow+2 to give "1.5+0.8+0.6". With RowSpan 2 or less,
                                    ' only the next row is appended.
                                    nSpan = glCInt(gsGetTagValue(sCellContentBuffer, "RowSpan"))
                                    sWhere = "MemberID=" & dorrador.Sys.Tools.DataTypeFunctions.gsCStr(nMemberId) &
                     " AND Row=" & dorrador.Sys.Tools.DataTypeFunctions.gsCStr(nRow + 1)
                                    Dim sCurrFieldContent As String
                                    Dim sNextRow As String

                                    sCurrFieldContent = gsGetDBValueCache(oClientInfo, "Params", "tdPrintFormsMemberContent", sWhere)
                                    sNextRow = ""

                                    sNextRow = Replace(gsGetTagValue(sCurrFieldContent, "RowHeight"), ",", ".")


                                    sRowHeight = sRowHeight & sNextRow

                                    If nSpan > 2 Then
                                        For lCount = 2 To nSpan - 1
                                            sWhere = "MemberID=" & dorrador.Sys.Tools.DataTypeFunctions.gsCStr(nMemberId) &
                         " AND Row=" & dorrador.Sys.Tools.DataTypeFunctions.gsCStr(nRow + lCount)
                                            sCurrFieldContent = gsGetDBValueCache(oClientInfo, "Params", "tdPrintFormsMemberContent", sWhere)
                                            sNextRow = Replace(gsGetTagValue(sCurrFieldContent, "RowHeight"), ",", ".")

                                            sRowHeight = sRowHeight & "+" & sNextRow
                                        Next
                                    End If

                                End If
                            Catch ex As Exception
                                ' A failure while collecting span heights is only logged. The
                                ' partially built expression is still summed below.
                                oClientInfo.LogSysEvent("Error in msGetPositionField.rospancheck:" & vbCrLf & ex.Message)

                            End Try


                            ' Str always writes a period as the decimal separator, so the CSS
                            ' value does not depend on the culture. A "+" without a trailing
                            ' position skips the span lookup and sums the expression as written.
                            sSpannedRowHeight = Str(mdGetSpanSumValue(sRowHeight)) & "cm"
                        Else
                            If Val(sCellHeight) > 0 Then
                                sSpannedRowHeight = Str(Val(sCellHeight)) & "cm"
                            Else
                                ' A zero or unparsable cell height falls back to 1px rather than
                                ' leaving the DIV without a height.
                                sSpannedRowHeight = "1px"
                            End If
                        End If
                    Else
                        If mbIsPreview = True Then
                            Dim sOldSpanned As Double
                            sOldSpanned = 0
                            ' In preview the height gets a 10% allowance. Example: offset 2 plus
                            ' cell height 1 gives 3, plus 0.3, so "3.3cm".
                            sOldSpanned = mdCalculatedMaxOffsetHeight + Val(sCellHeight)
                            sOldSpanned += sOldSpanned * 10 / 100
                            sSpannedRowHeight = Str(sOldSpanned) & "cm"
                        Else
                            sSpannedRowHeight = Str(mdCalculatedMaxOffsetHeight + Val(sCellHeight)) & "cm"
                        End If

                    End If

                    Dim sBGStyle As String
                    Dim sAlignStyle As String

                    sBGStyle = gsGetActionBGColor(nMemberId, nRow, nCol, nActionID)

                    sAlignStyle = gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID)

                    ' Prefixing PADDING with "1" gives an unknown CSS property, which browsers
                    ' ignore. The align padding is therefore dropped on the outer TD of a
                    ' cross-text block.
                    sAlignStyle = Replace(sAlignStyle, "PADDING:", "1PADDING:")

                    ' The DIV clips overflow to the computed spanned height. The inner table fills
                    ' it and carries the background and DIV alignment. The debug option also
                    ' prints the computed height in a tiny font.
                    sColHTML = "<TD " & sCellID & IIf(mbDebug = True Or mbCustomDebug = True, " style='border:1px solid yellow' ", "") & sCellTDStyle & sAlignStyle & "><DIV  style='1background-color:yellow;overflow:hidden;width:100%;" & Str(dCrossWidth) & "cm;height:" & sSpannedRowHeight & "' " & sBGStyle & ">" & _
                                            "<TABLE height=100% width=100% CELLSPACING='0' CELLPADDING='0'  " & msFormFontFamily & msFormSTDFontSize & " >" & _
                                            "<TR>" & _
                                            "<TD " & sBGStyle & gsGetDivAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & IIf(mbDebug = True Or Me.mbCustomDebug = True, "<font style='font-size:7px'>(" & Str(mdCalculatedMaxOffsetHeight + Val(sCellHeight)) & "cm)</font>", "") & sUncFieldContent & "</TD>" & _
                                            "</TR>" & _
                                            "</TABLE>" & _
                                            "</DIV></TD>"

                Else
                    ' The non-cross cell applies background and alignment directly to the TD. Only
                    ' when Clip is set is the content wrapped in an overflow-hidden DIV of the
                    ' cell height, or 1px if that height is zero.
                    sColHTML = "<TD  " & sCellID & IIf(mbDebug = True Or mbCustomDebug = True, " style='border:1px solid yellow' ", "") & sCellTDStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & IIf(bClipContent = True, "<DIV style='overflow:hidden;height:" & _
                    IIf(gcCCur(sCellHeight) = 0, "1px", sCellHeight & "cm") & "' >" & _
                    sUncFieldContent & "</DIV></TD>", sUncFieldContent & "</TD>")
                End If

                ' In every mode except Order, content that fails the text-change check is swapped
                ' for a bare empty TD. This early return drops the edit-mode attributes.
                If Not (glDataSourceMode = wfDesignModeEnum.Order) Then
                    If mbCheckTextChangeFieldDisplay(sColHTML, sCellContentBuffer, nRow, nCol) = False Then
                        sColHTML = "<TD></TD>"
                        Return sColHTML
                    End If
                End If
            Else
                sColHTML = "<TD " & sCellID & "></TD>"
            End If

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in msGetPositionField:" & vbCrLf & ex.Message)
            Throw ex
        End Try

        msGetPositionField = sColHTML
    End Function

    ''' <summary>
    ''' Decides display from the cell's GroupTypeToShow and the text last shown at the same row and
    ''' column. It keeps asLastRowFields up to date as state shared across calls, and returns False
    ''' unless a branch sets True.
    ''' </summary>
    Private Function mbCheckTextChangeFieldDisplay(ByRef sCurrFieldText As String, ByRef sAktParams As String, ByRef nRow As Integer, ByRef nCol As Integer) As Boolean
        Dim sGrpToShow As String
        sGrpToShow = gsGetTagValue(sAktParams, "GroupTypeToShow")
        ' The group type is fixed to "3" here, so the first branch fires whenever GroupTypeToShow
        ' contains "3". In that branch the cell shows only when its HTML differs from the last one
        ' stored for that position.
        msCurrGroupType = "3"
        'Aktuelle Gruppe führt zu einer Anzeige
        '# Wir bauen hier das Verhalten für die Bestellpositionen nach !
        'Bei LastRow werden blöcke die nicht angezeigt werden nur leerzeichen gedruckt
        If InStr(1, sGrpToShow, msCurrGroupType, False) > 0 Then
            'Wenn sich der aktuelle Text vom letzten Feldtext unterscheidet "auf Differenz prüfen" "PF Body"
            If sCurrFieldText <> asLastRowFields(nRow, nCol) Then mbCheckTextChangeFieldDisplay = True
            'Aktuellen Text in letzten Dateninhalt übernehmen
            asLastRowFields(nRow, nCol) = sCurrFieldText

        ElseIf InStr(1, sGrpToShow, "4", False) > 0 Then
            'Wenn sich der aktuelle Text nicht vom letzten Feldtext und noch nicht gesetzt ist druchwinken sonst blank
            If sCurrFieldText <> asLastRowFields(nRow, nCol) And asLastRowFields(nRow, nCol) <> "" Then mbCheckTextChangeFieldDisplay = True
            'Aktuellen Text in letzten Dateninhalt übernehmen
            asLastRowFields(nRow, nCol) = sCurrFieldText
        Else
            'Anzeigen ohne Änderung Kopf und Fuss
            mbCheckTextChangeFieldDisplay = True
        End If

    End Function

    ''' <summary>
    ''' In Order mode the decision uses PosTypeToShow and the current order position's PosType.
    ''' Otherwise it uses GroupTypeToShow and the group-change and end-of-data state of moBodyRs,
    ''' and also sets msCurrGroupType as state shared with mbCheckTextChangeFieldDisplay.
    ''' </summary>
    Private Function mbCheckPosFieldDisplay(ByRef sAktParams As String) As Boolean
        Dim sPosTypeToShow As String
        Dim sGrpToShow As String

        'Aufgrund der Gruppentypen in Form und Typen in Params
        'die Anzeige entschneiden
        If Not (glDataSourceMode = wfDesignModeEnum.Order) Then
            sGrpToShow = gsGetTagValue(sAktParams, "GroupTypeToShow")
            ' Empty, "3" and "4" always show here, because "3" and "4" are decided afterwards by
            ' the text-change check in msGetPositionField.
            If sGrpToShow = "" Or sGrpToShow = "3" Or sGrpToShow = "4" Then 'Muss in jedem Fall angezeigt werden
                mbCheckPosFieldDisplay = True
            Else
                'Gruppentype ermitteln Reporting
                Dim bAtEnd As Boolean = moBodyRs.EOF
                If Me.mbCheckGroupChange = True Then
                    If Me.mbCheckRsEof(moBodyRs) = True Then
                        If Not bAtEnd Then moBodyRs.MovePrevious()
                        msCurrGroupType = "12"
                    Else
                        msCurrGroupType = "1"
                    End If
                Else
                    If Me.mbCheckRsEof(moBodyRs) = True Then
                        If Not bAtEnd Then moBodyRs.MovePrevious()
                        msCurrGroupType = "2"
                    Else
                        msCurrGroupType = "0"
                    End If
                End If

                'Aktuelle Gruppe führt zu einer Anzeige
                '# Wir bauen hier das Verhalten für die Bestellpositionen nach !
                'Bei LastRow werden blöcke die nicht angezeigt werden nur leerzeichen gedruckt
                If InStr(1, msCurrGroupType, sGrpToShow, False) > 0 Then mbCheckPosFieldDisplay = True
            End If
            Exit Function
        Else
            ' An empty PosTypeToShow shows the cell. Because InStr with an empty search string
            ' returns its start position, a position whose PosType is empty also passes.
            sPosTypeToShow = gsGetTagValue(sAktParams, "PosTypeToShow")
            'Template-PosType ermitteln
            If sPosTypeToShow = "" Then
                mbCheckPosFieldDisplay = True
                Exit Function
            End If

            'Aktuellen PosType prüfen
            If InStr(1, sPosTypeToShow, oCurrOrderPos.sProp("PosType", ""), False) > 0 Then mbCheckPosFieldDisplay = True
            Exit Function
        End If

    End Function

End Class
