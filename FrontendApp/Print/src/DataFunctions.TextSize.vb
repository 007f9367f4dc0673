' Estimates how much space form fields take when printed, so that page layout can track the
' tallest field overflow and the running page height. Field widths are percentages of the page
' width left after the two margins. A '*' width takes the share of 100 that the fixed widths in an
' earlier row leave free. Text height comes from a browser control, a PDF engine or a
' character-count heuristic over the HTML markup, chosen by the flags mbBrowserHeightCalc and
' mbPdfHeightCalc. mbCheckIsMaxFieldText and mnGetFieldWidth need msFormWidth set and do nothing
' without it.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Print.PdfDocument

Imports wfPrintTools

Partial Public Class DataFunctions

    ''' <summary>
    ''' Raises mdCalculatedMaxOffsetHeight to this field's height beyond its RowHeight, when that is
    ''' larger. The result is False on every path; the useful effect is on the shared fields. It
    ''' also updates asLastRowFields2, mnMaxTextLen, mnLastBlockActionSize and mnColWidthLastField.
    ''' </summary>
    Private Function mbCheckIsMaxFieldText(ByVal nMemberId As Integer, ByVal nRow As Integer, ByVal nCol As Integer, ByRef nActionID As Integer, ByRef sDataText As String, ByRef sAktParams As String) As Boolean
        Dim nIst As Double
        Dim nCharCount As Integer
        Dim sColWidth As String
        Dim sColSpan As String
        Dim sHLine As String
        Dim sGroupTypeToShow As String
        Dim sCellPadding As String
        Dim sBorderTop As String
        Try
            ' With no form width there is no page width to measure against, so the field is
            ' skipped.
            If msFormWidth = "" Then
                Return False

            End If

            ' In report and data view modes, when group type 3 is shown, a value equal to the one
            ' last seen in the same cell is not measured again. Each new value is stored in
            ' asLastRowFields2 for the next comparison.
            If glDataSourceMode = wfDesignModeEnum.Report Or glDataSourceMode = wfDesignModeEnum.DataView Then
                sGroupTypeToShow = gsGetTagValue(sAktParams, "GroupTypeToShow")
                msCurrGroupType = "3"


                If InStr(1, sGroupTypeToShow, "3", False) > 0 Then
                    If sDataText = asLastRowFields2(nRow, nCol) Then
                        asLastRowFields2(nRow, nCol) = sDataText
                        Return False
                    Else
                        asLastRowFields2(nRow, nCol) = sDataText

                    End If
                End If

            End If

            ' Decimal commas in the padding are turned into points before myVal reads them; the
            ' same is done for every RowHeight read below.
            sCellPadding = Replace(gsGetTagValue(sAktParams, "CellPadding"), ",", ".", True)
            Debug.Print(sCellPadding)

            ' For these action IDs no text is measured. The size left in mnLastBlockActionSize by
            ' the last block action is used instead and then reset to 0, so each block size is
            ' counted once.
            If (nActionID = 3 Or nActionID = 4 Or nActionID = 5 Or nActionID = 10 Or nActionID = 11 Or nActionID = 12 Or nActionID = 13 Or nActionID = 14) Then

                ' Example: block size 3.0, RowHeight 0.5, CellPadding 0.1 gives 3.0 - 0.5 + 2 *
                ' 0.1 = 2.7. A block no taller than the row gives 0 plus the padding.
                sBorderTop = Replace(gsGetTagValue(sAktParams, "RowHeight"), ",", ".", True)
                nIst = mnLastBlockActionSize
                If nIst > myVal(sBorderTop) Then
                    nIst = nIst - myVal(sBorderTop)
                Else
                    nIst = 0
                End If

                If IsNumeric(sCellPadding) = True Then
                    nIst = nIst + 2 * myVal(sCellPadding)
                End If


                If nIst > mdCalculatedMaxOffsetHeight Then
                    mdCalculatedMaxOffsetHeight = nIst
                End If
                mnLastBlockActionSize = 0

                ' A RowHeight containing '+' clears the maximum offset, so such a row never
                ' carries an overflow forward.
                If InStr(1, Replace(gsGetTagValue(sAktParams, "RowHeight"), ",", ".", True), "+", True) > 0 Then
                    mdCalculatedMaxOffsetHeight = 0
                End If


                Exit Function
            End If
            'wenn es sich um kein Text Objekt handelt und keine Cellen mehr ausgw;hlt sind dann kann der Text gesucht werden
            nCharCount = Len(msConvert2Plain(sDataText))

            ' mnMaxTextLen is reset to -1 just above, so the first test holds for any length and
            ' the measurement below runs on every call that reaches here.
            mnMaxTextLen = -1
            If mnMaxTextLen < nCharCount Or InStr(1, sDataText, "<BR>", False) > 0 Or sCellPadding <> "" Then
                mnMaxTextLen = nCharCount

                sColWidth = gsGetTagValue(sAktParams, "ColWidth")
                ' Example of a '*' width traced through mnGetCrossWidth: for a field in row 5 it
                ' gets 4 and sums row 3; for fields in rows 1 to 3 it reads row 1.
                If sColWidth = "*" Then
                    If nRow > 1 Then
                        Dim nCrossCheckWidth As Integer
                        nCrossCheckWidth = mnGetCrossWidth(nMemberID:=nMemberId, nCol:=nCol, nRow:=nRow - 1)
                        sColWidth = gsCStr(nCrossCheckWidth)
                    Else
                        Dim nCrossCheckWidth As Integer
                        nCrossCheckWidth = mnGetCrossWidth(nMemberID:=nMemberId, nCol:=nCol, nRow:=nRow - 1)
                        sColWidth = gsCStr(nCrossCheckWidth)
                    End If
                End If

                sColSpan = gsGetTagValue(sAktParams, "ColSpan")

                ' A span other than 1 replaces the single column width with the width
                ' mnGetColWidthForColSpan gives for the spanned columns. That width is kept in
                ' mnColWidthLastField.
                If sColSpan <> "" And sColSpan <> "1" Then
                    sColWidth = mnGetColWidthForColSpan(nRow, nCol, sColWidth, glCInt(sColSpan), nMemberId)

                    mnColWidthLastField = myVal(sColWidth)
                Else

                End If


                ' Percent to absolute width, for example ColWidth 50 on a rest width of 17.5 gives
                ' 8.75. Padding on both sides then narrows it, so 0.2 padding leaves 8.35.
                mnMaxTextLenColWidth = glCInt(sColWidth) / 100 * mnGetPageRestWidth()

                If IsNumeric(sCellPadding) = True Then
                    mnMaxTextLenColWidth = mnMaxTextLenColWidth - 2 * myVal(sCellPadding)
                End If

                ' The measured height is scaled by mnToleranceFactor. Only the part above
                ' RowHeight counts as overflow, and padding is added back on top and bottom.
                nIst = mnGetTextHeight(sDataText, mnMaxTextLenColWidth, True, True) * mnToleranceFactor

                sHLine = Replace(gsGetTagValue(sAktParams, "RowHeight"), ",", ".", True)

                If nIst > myVal(sHLine) Then
                    nIst = nIst - myVal(sHLine)
                Else
                    nIst = 0
                End If

                If IsNumeric(sCellPadding) = True Then
                    nIst = nIst + 2 * myVal(sCellPadding)
                End If

                If InStr(-1, sDataText, "<IMG wfNoRepeat=-1 style='height:", True) <> 0 Then

                End If

                If nIst > mdCalculatedMaxOffsetHeight Then
                    mdCalculatedMaxOffsetHeight = nIst
                End If
                If InStr(1, Replace(gsGetTagValue(sAktParams, "RowHeight"), ",", ".", True), "+", True) > 0 Then
                    mdCalculatedMaxOffsetHeight = 0
                End If

            End If

        Catch ex As Exception
            ' The error is logged and then raised again, so callers still see the failure.
            moClientInfo.LogSysEvent("Error in mbCheckIsMaxFieldText:" & vbCrLf & ex.Message)
            Throw ex

        End Try

    End Function
    ''' <summary>
    ''' Reads the field's Params from the cached member content. It returns its width in page units
    ''' as ColWidth percent of mnGetPageRestWidth, or 0 when msFormWidth is empty. With no member ID
    ''' given, msCurrMemberID is used.
    ''' </summary>
    Private Function mnGetFieldWidth(ByVal nRow As Integer, ByVal nCol As Integer, Optional ByVal sMemberID As String = "") As Double
        Dim sActParams As String
        Dim sColWidth As String
        Dim sColSpan As String
        Dim nColSpanWidth As Integer = 0
        Dim sSQL As String
        Dim oRS As Recordset = Nothing
        Dim nCrossCheckWidth As Integer


        Dim sValue As String = ""


        Try
            If msFormWidth = "" Then
                Exit Function

            End If
            If sMemberID = "" Then
                sMemberID = msCurrMemberID
            End If
            ' The filter is built only from integers, so the member ID is passed through glCInt
            ' before it goes into the text.
            sSQL = "MemberID=" & gsCStr(glCInt(sMemberID)) & " AND Row=" & gsCStr(nRow) & " AND Col=" & gsCStr(nCol)


            sActParams = DataMethods.gsGetDBValueCache(moClientInfo, "Params", "tdPrintFormsMemberContent", sSQL)
            sColWidth = gsGetTagValue(sActParams, "ColWidth")


            ' A '*' width uses the share that mnGetCrossWidth finds unused in an earlier row.
            If sColWidth = "*" Then
                If nRow > 1 Then

                    nCrossCheckWidth = mnGetCrossWidth(glCInt(sMemberID), nCol, nRow - 1)
                Else
                    nCrossCheckWidth = mnGetCrossWidth(glCInt(sMemberID), nCol, nRow - 1)
                End If

                sColWidth = gsCStr(nCrossCheckWidth)
            End If

            ' A missing ColWidth counts as zero width.
            If sColWidth = "" Then
                sColWidth = "0"
            End If

            sColSpan = gsGetTagValue(sActParams, "ColSpan")
            ' For spanned cells the width of the whole span is converted the same way.
            If sColSpan <> "" And sColSpan <> "1" Then

                sColWidth = mnGetColWidthForColSpan(nRow, nCol, sColWidth, glCInt(sColSpan), glCInt(sMemberID))

                mnGetFieldWidth = myVal(sColWidth) / 100 * mnGetPageRestWidth()


                mnGetFieldWidth = mnGetFieldWidth
                Exit Function
            End If
            ' Example: ColWidth 25 on a rest width of 17.5 gives 4.375.
            mnGetFieldWidth = myVal(sColWidth) / 100 * mnGetPageRestWidth()
            Debug.Print("mnGetFieldWidth:" & mnGetFieldWidth)


        Catch ex As Exception
            moClientInfo.LogSysEvent("Error in mnGetFieldWidth:" & vbCrLf & ex.Message)
            Throw ex

        End Try

    End Function
    ''' <summary>
    ''' Printable width is msFormWidth minus the first two values of the form's semicolon-separated
    ''' Margins. Example: width 21 and margins starting "2;1.5;" give 17.5.
    ''' </summary>
    Private Function mnGetPageRestWidth() As Double
        Dim sMargins As String
        Dim sSplitTopMem As String
        Dim sSplitBottomMem As String
        Dim sValue As String

        sMargins = DataMethods.gsGetDBValue(moClientInfo, "Margins", "tdPrintForms", "FormID=" & glCInt(msFormID))


        ' Reading index 4 needs at least five entries in Margins, or Split's array index fails.
        sValue = Split(sMargins, ";")(4)
        sSplitTopMem = Split(sMargins, ";")(0)
        sSplitBottomMem = Split(sMargins, ";")(1)

        mnGetPageRestWidth = myVal(msFormWidth) - myVal(sSplitTopMem) - myVal(sSplitBottomMem)

    End Function
    ''' <summary>
    ''' Returns 100 minus the sum of the numeric ColWidth values in row nRow - 1 of the member,
    ''' skipping blank and '*' widths. Example: widths 30, 20 and '*' give 50. When the sum reaches
    ''' 100 the result stays 0.
    ''' </summary>
    Private Function mnGetCrossWidth(ByVal nMemberId As Integer, ByVal nCol As Integer, ByVal nRow As Integer) As Integer
        Dim sSQL As String
        Dim oRS As Recordset
        Dim sParams As String
        Dim sColWidth As String
        Dim nSumColWidth As Integer
        ' The row is clamped to at least 2, so the row read is never below 1.
        If nRow <= 2 Then
            nRow = 2
        End If
        '4.8.x Lösung MemberType 99 Wenn Member vom Typ "Meherere Formulare" ist, ab ROW 2 (Überschriften) lesen
        If DataMethods.glGetDBValue(moClientInfo, "MemberTypeID", "tdPrintFormMembers", "MemberID=" & nMemberId) = 99 Then
            nRow = 2
        End If

        ' Every cell of that row is read, so its ColWidth values add up over the whole row.
        sSQL = "SELECT params FROM tdPrintFormsMemberContent WHERE  ROW=" & gsCStr(nRow - 1) & " AND MemberID=" & nMemberId


        oRS = DataMethods.grsGetDBRecordsetDirectCache(moClientInfo, sSQL)
        While Not oRS.EOF()

            sParams = oRS.Fields("Params").sValue
            sColWidth = gsGetTagValue(sParams, "ColWidth")
            If sColWidth <> "" And sColWidth <> "*" Then
                nSumColWidth += glCInt(sColWidth)
            End If

            oRS.MoveNext()
        End While
        oRS.Close()
        If nSumColWidth < 100 Then
            mnGetCrossWidth = 100 - nSumColWidth
        End If

    End Function
    ''' <summary>
    ''' Thin wrapper that uses the buffered tag stripper.
    ''' </summary>
    Private Function msConvert2Plain(ByRef sHtml As String) As String
        Return msConvert2PlainBuffer(sHtml)
    End Function

    ''' <summary>
    ''' Removes HTML tags character by character and turns &amp;nbsp; into spaces. Text with neither
    ''' '&lt;' nor '&gt;' is returned after that replacement only. Example: "a&lt;b&lt;i&gt;c" gives
    ''' "abc". The "b" after an unclosed '&lt;' is kept when the next '&lt;' starts, while a
    ''' trailing "&lt;xyz" with no '&gt;' is dropped.
    ''' </summary>
    Private Function msConvert2PlainBuffer(ByRef sHtml As String) As String

        Dim nPosLT As Integer

        Dim sHTMLChar As String

        Dim sOutText As String = ""
        Dim bReplace As Boolean
        Dim oFS As New FastString
        Dim sTagBuffer As String = ""
        sOutText = Replace(sHtml, "&nbsp;", " ", True)
        If InStr(-1, sOutText, "<", True) = 0 And InStr(-1, sOutText, ">", True) = 0 Then
            Return sOutText
        Else

            oFS.bClear()

            bReplace = True

            For nPosLT = 1 To Len(sOutText)
                sHTMLChar = Mid(sOutText, nPosLT, 1)

                ' A second '<' before any '>' shows the buffered text was not a tag, so it is
                ' written to the output.
                If sHTMLChar = "<" Then
                    bReplace = False
                    If sTagBuffer <> "" Then
                        oFS.bAppend(sTagBuffer)
                    End If
                    sTagBuffer = ""
                End If


                ' A closing '>' ends the tag and discards what was buffered for it.
                If sHTMLChar = ">" Then
                    bReplace = True
                    sTagBuffer = ""
                End If


                If bReplace And sHTMLChar <> ">" Then
                    oFS.bAppend(sHTMLChar)

                Else
                    If sHTMLChar <> ">" And sHTMLChar <> "<" Then
                        sTagBuffer = sTagBuffer & sHTMLChar
                    End If
                End If


            Next

            Return oFS.sString
        End If


    End Function

    ''' <summary>
    ''' Same tag removal without the tag buffer: everything after a '&lt;' is dropped until the next
    ''' '&gt;'. String concatenation is used, and mLogTime marks start and end.
    ''' </summary>
    Private Function msConvert2Plain_old(ByRef sHtml As String) As String
        Dim nPosLT As Integer

        Dim sHTMLChar As String
        Dim sPlainHtml As String
        Dim sOutText As String
        Dim bReplace As Boolean

        mLogTime("msConvert2Plain,Start")

        sPlainHtml = Replace(sHtml, "&nbsp;", " ", True)


        sOutText = ""
        bReplace = True

        For nPosLT = 1 To Len(sPlainHtml)
            sHTMLChar = Mid(sPlainHtml, nPosLT, 1)

            If sHTMLChar = "<" Then
                bReplace = False
            End If

            If sHTMLChar = ">" Then
                bReplace = True
            End If

            If bReplace And sHTMLChar <> ">" Then
                sOutText = sOutText & sHTMLChar
            End If


        Next
        msConvert2Plain_old = sOutText
        mLogTime("msConvert2Plain,End")
    End Function
    ''' <summary>
    ''' Adds a row height to the running mnCurrPageSize and returns the new total. "MAX" or "*"
    ''' counts as 0 and, since the parameter is ByRef, the caller's string becomes "0".
    ''' </summary>
    Private Function mnAddToCurrPageHeight(ByRef sHeight As String, Optional ByVal bUseMinRowHeight As Boolean = True) As Double
        Dim nPos As Integer
        Dim nCurrHeight As Double
        If UCase(sHeight) = "MAX" Or sHeight = "*" Then
            sHeight = "0"
        End If

        If mnCurrPageSize = 0 And mnPageCounter = 1 And mnMemberTypeID <> 5 Then


        End If
        ' With '+', only the text up to and including the plus sign is read, and no minimum row
        ' height applies.
        nPos = InStr(1, sHeight, "+", True)
        If nPos > 0 Then
            mnCurrPageSize = mnCurrPageSize + myVal(Replace(Left(sHeight, nPos), ",", ".", True))
        Else
            nCurrHeight = myVal(Replace(sHeight, ",", ".", True))

            ' Example: "0,3" with mdMinRowHeight 0.5 adds 0.5 unless bUseMinRowHeight is False.
            If nCurrHeight < mdMinRowHeight And bUseMinRowHeight = True Then
                nCurrHeight = mdMinRowHeight
            End If
            mnCurrPageSize = mnCurrPageSize + nCurrHeight
        End If

        mnAddToCurrPageHeight = mnCurrPageSize

    End Function

    ''' <summary>
    ''' Estimates the printed height of HTML text in a field of width nFieldWidth. The browser or
    ''' PDF measurement is used when its flag is set. Otherwise lines are estimated from plain-text
    ''' length per row plus extra lines counted from markup, and multiplied by nCharRowHeight.
    ''' </summary>
    Private Function mnGetTextHeight(ByVal sText As String, ByRef nFieldWidth As Double, Optional ByVal bCheckCR As Boolean = False, Optional ByVal bCheckCROverFlow As Boolean = False) As Double

        Dim nTextHeight As Double
        Dim nCount As Double
        Dim nIdx As Integer
        Dim nLenText As Integer
        Dim sCompText As String = ""
        Dim nAnzCharPerRow As Integer
        Dim nMindestHeight As Double
        Dim nRuleCount As Double
        Dim nSupCount As Double
        Dim nParagraphLines As Double
        Dim nLines As Double
        Dim nMultiLine As Double
        Dim nImgHeigh As Double


        Dim sRelDimension As String
        Dim sOutText As String

        Dim sAllTexts As String

        Dim sBefore As String

        Dim nDivRowCount As Integer
        Dim nEmptyDivCount As Integer

        Dim nHeightCorrection As Double

        sAllTexts = sText
        Try


            If mbBrowserHeightCalc = True Then

                sRelDimension = Replace(gsCStr(nFieldWidth), ",", ".", True)
                nTextHeight = mdGetBrowserTextHeight("<nobr>" & sAllTexts & "</nobr>", sRelDimension)
                Return nTextHeight

            End If
            ' The PDF document is created on first use and kept in moPdfObject for later calls.
            If mbPdfHeightCalc = True Then
                If moPdfObject Is Nothing Then
                    moPdfObject = New PDFDocument
                End If

                nTextHeight = moPdfObject.gdGetHTMLHeight("<nobr>" & sAllTexts & "</nobr>", gcCCur(nFieldWidth))
                Return nTextHeight

            End If

            nAnzCharPerRow = glCInt(nFieldWidth / nCharWith)

            ' Only texts with <BR> count breaks. Each break adds 1 line, one closer to the start
            ' than nAfterRowSize adds 1 more, and one at position 1 adds another; the total is
            ' halved below.
            If InStr(1, sText, "<BR>", False) > 0 And sCompText = "" Then
                'cause of problems with long text in pdf calculation
                nAnzCharPerRow = mlGetCharacterPerRow(moClientInfo, sText, gcCCur(nFieldWidth), True)

                sOutText = msCutHTMLFromText(Replace(sText, "<BR>", "$break$", False))

                sBefore = sOutText
                nLenText = Len(sOutText)


                Dim nAfterRowSize As Integer
                ' nAfterRowSize is a third of the characters per row, but at least 10.
                nAfterRowSize = nAnzCharPerRow \ 3

                If nAfterRowSize < 10 Then
                    nAfterRowSize = 10
                End If

                ' Example: "Hello<BR><BR>World" gives a break at 6 (+2), then one at 1 of the rest
                ' (+3): 5, halved to 2.5.
                While InStr(1, sOutText, "$break$", False) <> 0

                    Dim nBreakBreak As Integer
                    nBreakBreak = InStr(1, sOutText, "$break$", False)

                    If nBreakBreak <> 0 Then

                        If nBreakBreak = 1 Then
                            nCount += 1

                        End If
                        If nBreakBreak < nAfterRowSize Then
                            nCount += 1
                        End If

                        nCount += 1


                        sOutText = Mid(sOutText, nBreakBreak + 7)
                    End If

                End While

            End If
            nCount = nCount / 2

            Dim nPosLi As Integer
            nPosLi = InStr(1, sText, "<LI>", False)
            nMultiLine = 0
            ' Each list item up to the next <LI> is measured by a recursive call, turned into
            ' lines by dividing by nCharRowHeight, and cut from the text so it is not counted
            ' again. The last item has no following <LI> and stays in the text. The loop stops
            ' after 100 items.
            If nPosLi > 0 Then
                Dim nCntHack As Integer

                Dim nPosLineClose As Integer
                Dim sCutText As String

                nCntHack = 0
                nPosLineClose = 0
                While True
                    nPosLineClose = InStr(nPosLi + 1, sText, "<LI>", False)

                    If nPosLineClose > 0 And nPosLi > 0 And nCntHack < 100 Then
                        sCutText = Mid(sText, nPosLi, nPosLineClose - nPosLi)

                        nMultiLine += ((mnGetTextHeight(Mid(sText, nPosLi + 4, nPosLineClose - nPosLi - 4), nFieldWidth, True, True) / nCharRowHeight))
                        sText = Replace(sText, sCutText, "", True)

                        nCntHack = nCntHack + 1
                    Else
                        Exit While
                    End If

                    nPosLi = InStr(1, sText, "<LI>", False)
                End While

            End If


            ' Each list start tag adds two lines. Each <P> adds 1.7, doubled later to 3.4 lines,
            ' and each <SUP> adds one line.
            If InStr(1, sText, "<UL>", False) > 0 Then
                nMultiLine = nMultiLine + mlCountChar(sText, "<UL>", False) * 2
            End If
            If InStr(1, sText, "<OL>", False) > 0 Then
                nMultiLine = nMultiLine + mlCountChar(sText, "<OL>", False) * 2
            End If

            If InStr(1, sText, "<P>", False) > 0 Then
                nParagraphLines = nParagraphLines + mlCountChar(sText, "<P>", False) * 1.7
            End If
            If InStr(1, sText, "<SUP>", False) > 0 Then
                nSupCount = nSupCount + mlCountChar(sText, "<SUP>", False)
            End If

            Dim nStrongLen As Integer
            Dim nStrongRounds As Integer
            Dim nStrongFoundPos As Integer
            Dim nStrongEndPos As Integer
            Dim nSubLineCheck As Integer
            Dim sActStrongLine As String

            nStrongLen = 0
            nStrongRounds = 0
            sActStrongLine = ""
            nStrongFoundPos = 0

            ' Sums the plain length of all bold spans; the search resumes at each closing tag.
            ' Example: 60 characters per row with 20 of 40 characters bold gives 60 - 30/10 = 57
            ' below.
            If InStr(1, sText, "<STRONG>", False) > 0 Then

                While True
                    nStrongFoundPos = InStr(nStrongFoundPos, sText, "<STRONG>", False)

                    If nStrongFoundPos <> 0 Then
                        nStrongEndPos = InStr(nStrongFoundPos, sText, "</STRONG>", True)

                        If nStrongEndPos > 0 Then
                            nSubLineCheck = nStrongEndPos - nStrongFoundPos - 8

                            If nSubLineCheck < 0 Then
                                nSubLineCheck = 0
                            End If

                            sActStrongLine = msCutHTMLFromText(Mid(sText, nStrongFoundPos + 8, nSubLineCheck))
                            nStrongLen = nStrongLen + Len(sActStrongLine)
                            nStrongFoundPos = nStrongEndPos

                            Continue While
                        Else
                            Exit While
                        End If

                    Else
                        Exit While

                    End If


                End While


            End If

            ' When bCheckCR is set and mbHeightCalcWithDiv is on, the DIV row counts are a lower
            ' bound for the line count. Overflow and serial-number rows are added only with
            ' bCheckCROverFlow.
            If mbHeightCalcWithDiv = True And bCheckCR = True Then

                nDivRowCount = mlShortDivRowsCount(moClientInfo, sText)
                If bCheckCROverFlow = True Then

                    nDivRowCount = nDivRowCount + mlShortDivRowsCountOverflow(moClientInfo, sText, gcCCur(nFieldWidth))
                End If
                If bCheckCROverFlow = True And (InStr(1, sText, "<TR id=""trSerialNumbers"">", True) > 0 Or InStr(1, sText, "id='trSerialNumbers'", True) > 0) Then
                    nDivRowCount = nDivRowCount + mlShortTRRowsCountOverflow(moClientInfo, sText, gcCCur(nFieldWidth))
                End If

            End If


            nEmptyDivCount = 0
            nIdx = 0

            ' Counts empty DIVs. They add lines only when the text already needs more than one
            ' line.
            While True
                nIdx = InStr(nIdx + 1, sText, "<DIV>&nbsp;</DIV>", True)

                If nIdx <> 0 Then
                    nEmptyDivCount = nEmptyDivCount + 1

                Else
                    Exit While
                End If

            End While



            ' Counts <TR> tags. Each search starts ten characters past the previous hit, the first
            ' at position 11. The count is a floor for the lines, and each row adds 0.1 height.
            If mbHeightCalcWithTR = True Then
                nIdx = 1
                nRuleCount = 0

                While True
                    nIdx = InStr(nIdx + 10, sText, "<TR>", False)

                    If nIdx <> 0 Then
                        nRuleCount = nRuleCount + 1

                    Else
                        Exit While

                    End If

                End While
            End If


            nIdx = 0
            While True
                nIdx = InStr(nIdx + 1, sText, "<IMG", False)


                If nIdx <> 0 Then
                    ' Without msPosDocumentHeight, each image adds 5 lines, or none when general
                    ' height clipping is on. With it set, each image adds that value straight to
                    ' the height.
                    If msPosDocumentHeight = "" Then


                        If mbCheckGeneralHeightClipping(moClientInfo, glCInt(msFormID)) = True Then
                            nImgHeigh = nImgHeigh + 0
                        Else
                            nImgHeigh = nImgHeigh + 5
                        End If

                    Else
                        nMindestHeight = nMindestHeight + myVal(msPosDocumentHeight)
                    End If

                Else
                    Exit While
                End If

            End While


            ' Stripping here, after the markup counts, keeps tags out of the character count.
            sText = msCutHTMLFromText(sText)

            ' Markup with no visible text yields 0, unless it holds &nbsp; or counted breaks.
            If Replace(sText, Chr(10), "", True) = "" And InStr(1, sAllTexts, "&nbsp;", True) = 0 And nCount = 0 Then
                mnGetTextHeight = 0
                Exit Function
            End If
            ' Line breaks and the $TRA$/$TRE$ markers are removed so they do not count as
            ' characters.
            sText = Replace(sText, Chr(13), "", True)
            sText = Replace(sText, Chr(10), "", True)
            sText = Replace(sText, "$TRA$", "", False)
            sText = Replace(sText, "$TRE$", "", False)


            nLenText = Len(sText)
            nAnzCharPerRow = mlGetCharacterPerRow(moClientInfo, sText, gcCCur(nFieldWidth), True)


            ' Bold text is wider, so its share of the text reduces the characters per row by a
            ' tenth of that share.
            If nLenText > 0 And nStrongLen > 0 Then
                nAnzCharPerRow = glCInt(nAnzCharPerRow - (nAnzCharPerRow * (nStrongLen / nLenText)) / 10)
            End If

            If nAnzCharPerRow = 0 Then
                nAnzCharPerRow = 1
            End If

            ' Example: 120 characters at 50 per row gives 2.4 lines before the additions and
            ' rounding below.
            nLines = nLenText / nAnzCharPerRow

            ' With mbMinOneRow, any non-empty text takes at least one full line.
            If nLines > 0 And nLines < 1 And nLenText > 0 And mbMinOneRow = True Then
                nLines = 1
            End If
            If nEmptyDivCount > 0 And nLines > 1 Then
                nLines = nLines + nEmptyDivCount
            End If

            If nLines <= nDivRowCount Then
                nLines = nDivRowCount
            End If
            If nLines <= nDivRowCount Then
                If nDivRowCount = 1 Then
                    If nLines <= 1 Then
                        nLines = 1
                    End If
                End If
            End If

            nLines = nLines + nImgHeigh + nCount


            If nLines > 3 Then
                nLines = gcRound(gcCCur(nLines), 0, wfEnumRoundMode.Cols)

            Else
                nLines = gcRound(gcCCur(nLines), 0, wfEnumRoundMode.Cols)
            End If

            ' List item lines are added after rounding, since they come from their own recursive
            ' measurements.
            nLines = nMultiLine + nLines


            '--Rule 16.02.2010 bei TR-Felder den höchsten Wert der Zeilen nehemn nicht addieren--
            If nRuleCount > nLines Then
                nLines = nRuleCount
            End If

            nLines = nLines + (nParagraphLines * 2)
            nLines = nLines + nSupCount

            ' Lines times row height, plus the direct image heights and 0.1 per table row.
            mnGetTextHeight = (nCharRowHeight * nLines) + nMindestHeight + nRuleCount * 0.1 + (nHeightCorrection * nCharRowHeight / 2)

            If mbDebug = True Then
                System.Diagnostics.Debug.Print(sText & ":" & mnGetTextHeight)
            End If
        Catch ex As Exception
            moClientInfo.LogSysEvent("Error in mnGetTextHeight:" & vbCrLf & ex.Message)
            Throw ex

        End Try

    End Function
    ''' <summary>
    ''' Counts occurrences of sChar in the text, optionally after stripping HTML. Each search starts
    ''' one past the last hit, so overlapping matches are counted. Callers pass False so the tags
    ''' themselves stay searchable.
    ''' </summary>
    Private Function mlCountChar(ByVal sText As String, ByVal sChar As String, ByVal bCutHTML As Boolean) As Integer
        Dim nCntHack As Integer
        Dim nLastPos As Integer
        Dim sNewText As String
        Dim nFoundPos As Integer
        Dim sCharSearch As String

        If bCutHTML = True Then
            sNewText = msCutHTMLFromText(sText)
        Else
            sNewText = sText
        End If


        sCharSearch = sChar
        nFoundPos = 0
        While True
            nFoundPos = InStr(nFoundPos + 1, sNewText, sCharSearch, False)

            If nFoundPos <> 0 Then
                nCntHack = nCntHack + 1
            Else
                Exit While
            End If
            nLastPos = nFoundPos
        End While
        mlCountChar = nCntHack
    End Function
    ''' <summary>
    ''' Decodes &amp;nbsp;, &amp;quot; (as a single quote) and &amp;amp; before stripping tags.
    ''' Because &amp;amp; is decoded last, "&amp;amp;nbsp;" ends as the literal "&amp;nbsp;", not a
    ''' space.
    ''' </summary>
    Private Function msCutHTMLFromText(ByVal sText As String) As String
        sText = Replace(sText, "&nbsp;", " ", True)
        sText = Replace(sText, "&quot;", "'", True)
        sText = Replace(sText, "&amp;", "&", True)
        Return msConvert2PlainBuffer(sText)

    End Function


    ''' <summary>
    ''' Measures the text with the print-tools control at the screen DPI, in centimetres. The text
    ''' is wrapped in the form's standard font tag, so the width string must hold a centimetre
    ''' number.
    ''' </summary>
    Private Function mdGetBrowserTextHeight(ByVal sText As String, ByVal sFieldWidth As String) As Double
        Dim nDPI As Int16
        Try

            ' The field is cleared first, so a new control is created and initialised on every
            ' call.
            oPrintTools = Nothing
            If oPrintTools Is Nothing Then
                oPrintTools = New wfPrintTools.DHTMLEditToolsClass
                oPrintTools.bInitControl()
            End If

            nDPI = oPrintTools.lGetDPI()
            mdGetBrowserTextHeight = oPrintTools.dCalculateTextHeight("<FONT " & msFormSTDFontSize & ">" & sText & "</FONT>", sFieldWidth & "cm", nDPI, wfEnumMetric.mtCentimeter)
            If mbDebug = True Then
                moClientInfo.LogSysEvent("mdGetBrowserTextHeight, Text:" & sText & "----FieldWidth:" & sFieldWidth & "cm=" & mdGetBrowserTextHeight)
            End If

        Catch ex As Exception
            ' On failure, browser measurement is switched off for all later calls. This also keeps
            ' the fallback call below from coming back here.
            oPrintTools = Nothing
            mbBrowserHeightCalc = False
            moClientInfo.LogSysEvent("mdGetBrowserTextHeight(object error,register wfPrintTools.dll), normal heightcalc used instead:" & ex.Message)
            mdGetBrowserTextHeight = mnGetTextHeight(sText, gcCCur(sFieldWidth), True, True)

        End Try
    End Function



End Class
