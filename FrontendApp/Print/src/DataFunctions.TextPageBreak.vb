' Splits an HTML text block at a page boundary for printing. It compares the text's measured
' height with the space left between what the page already holds and the footer, and returns the
' part that fits. The text type decides which markup serves as a break point: line breaks, table
' rows, list items, div ends, sentence ends, semicolons or spaces. Each type rebuilds valid markup
' around the cut. The part that moves on is left in msTempText, except for HeaderFooter, which
' embeds "$FF$" markers in the returned text instead. The page fill in mnCurrPageSize and the
' cached footer height are shared class state that this code reads and updates.
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.StringFunctions


Partial Public Class DataFunctions

    ''' <summary>
    ''' Returns the part of sText meant for this page. mnFieldWidth is copied once and used as the
    ''' layout width for every height measurement. An sTextType that no Case matches returns an
    ''' empty string, leaves msTempText unchanged and still resets the layout counters after the
    ''' Select.
    ''' </summary>
    Private Function msCheckTextPB(ByVal sText As String,
                            Optional ByRef sTextType As String = "HeaderFooter",
                             Optional ByRef mnFieldWidth As Double = 17) As String
        ' This empty default is what the caller gets when an exception occurs before any branch
        ' assigns a result.
        msCheckTextPB = ""
        ' In every scan loop, nBreakPos is the break candidate just found and nLastLinePos is the
        ' previous one, which is the last cut whose prefix still fitted (0 on the first pass).
        ' nCurrHeight is the height measured up to nBreakPos. It starts at 0, so each loop runs at
        ' least once while space is left.
        Dim nLastCurrHeight As Double, nLastLinePos As Int32
        Dim nContainerHeight As Double, nCheckHeight As Double
        Dim nFieldWidth As Double
        Dim nBreakPos As Int32, nCurrIndex As Int32, nCurrHeight As Double
        Dim nCurrLinepos As Int32
        Dim sCheck As String, nCurrListItemHeight As Double, nCurrListItemRows As Integer
        Dim nCurrTextLineCounter As Integer
        Dim nPadHeight As Double
        If InStr(1, sText, "222") > 0 Then
            sText = sText
        End If

        Try
            nFieldWidth = mnFieldWidth
            ' The footer height is fetched once and cached in mnCurrFooterHeight. Zero counts as
            ' not yet loaded, so a form whose footer really measures 0 is queried again on every
            ' call.
            If mnCurrFooterHeight = 0 Then mnCurrFooterHeight = mnGetCurrFooterHeight(msFormID)
            ' Space left on the page is the form height minus the height already filled minus the
            ' footer. Example: form height 27, filled 20 and footer 2 leave 5 for this text.
            nContainerHeight = myVal(msFormHeight) - mnCurrPageSize - mnCurrFooterHeight
            ' With no space left, the Else at the end returns the whole text unchanged and
            ' msTempText keeps its previous value.
            If nContainerHeight > 0 Then
                ' Only PosText measures with both extra flags set; every other type measures with
                ' them off for this first check.
                nCheckHeight = mnGetTextHeight(sText, nFieldWidth, sTextType = "PosText", sTextType = "PosText")
                ' The comparison is strict, so a text exactly as tall as the space left still goes
                ' to the splitting branches. When the text fits, msTempText is cleared so nothing
                ' carries over.
                If nContainerHeight > nCheckHeight Then
                    msCheckTextPB = sText
                    msTempText = ""
                Else
                    ' nCurrIndex is read only by the HeaderFooter second pass. Every scan below
                    ' starts at position 1 because nBreakPos is 0.
                    nCurrIndex = 1
                    nBreakPos = 0
                    Select Case sTextType
                        Case "HeaderFooter"
                            ' Walks the "<br>" tags from left to right and measures the text
                            ' before each one. It stops at the first break whose prefix no longer
                            ' fits, or when no further break exists, in which case nBreakPos ends
                            ' as 0.
                            Do While nCurrHeight < nContainerHeight
                                nLastLinePos = nBreakPos
                                nBreakPos = InStr(nBreakPos + 1, sText, "<br>")
                                If nBreakPos <> 0 Then nCurrHeight = mnGetTextHeight(Left(sText, nBreakPos - 1), nFieldWidth, False, False) Else Exit Do
                            Loop
                            nCurrLinepos = Len(Left(sText, nLastLinePos))
                            ' The last fitting "<br>" is replaced by "$FF$". Both are four
                            ' characters long, so Mid at nLastLinePos + 4 skips exactly the tag.
                            ' Example: "A<br>B<br>C", where "A" fits but "A<br>B" does not,
                            ' becomes "A$FF$B<br>C". If there is no break, or the first prefix
                            ' already overflows, the text comes back without a marker. If()
                            ' evaluates only the chosen branch, so Left with length -1 is never
                            ' reached.
                            msCheckTextPB = If(nLastLinePos = 0, sText, Left(sText, nLastLinePos - 1) _
                                   & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nContainerHeight) & "Höhe gesamt:" & gsCStr(nCheckHeight) & "Höhe:" & gsCStr(nCurrHeight) _
                                             & "Breite:" & gsCStr(nFieldWidth) & "FontHeight:" & gsCStr(nCharRowHeight) & "AvgCharsPerRow:" & gsCStr(mlGetCharacterPerRow(moClientInfo, sText, gcCCur(nFieldWidth), True)), "") _
                                   & "$FF$" _
                                    & Mid(sText, nLastLinePos + 4))
                            ' The two nCheckHeight terms cancel, so the page fill becomes minus
                            ' the measured height minus the footer height.
                            mnCurrPageSize = nCheckHeight - nCurrHeight - nCheckHeight - 0 - mnCurrFooterHeight
                            ' The second pass starts at the break that overflowed, or at the last
                            ' break when all of them fitted. It measures against a whole new page:
                            ' the form height minus the footer and the page start height.
                            If nBreakPos = 0 Then nBreakPos = nLastLinePos
                            ' nCurrIndex marks where the remainder starts in sText.
                            nCurrIndex = nBreakPos

                            ' A fresh page offers the form height minus the footer and minus the
                            ' page start height of the current form.
                            nContainerHeight = myVal(msFormHeight) - mnCurrFooterHeight - Me.mnGetPageStartHeight(gsCStr(mlCurrFormID), False)

                            ' The remainder is measured from the break position itself, so it
                            ' includes the "<br>" tag that starts it.
                            If nCurrIndex > 0 Then nCheckHeight = mnGetTextHeight(Mid(sText, nCurrIndex), nFieldWidth, sTextType = "PosText", sTextType = "PosText")
                            ' Only a remainder taller than a whole page gets a second marker.
                            ' nCurrIndex is 0 only when the text contains no "<br>" at all.
                            If nCurrIndex > 0 AndAlso nContainerHeight < nCheckHeight Then
                                sCheck = ""
                                sCheck = Mid(msCheckTextPB, nLastLinePos + 4)
                                nCurrHeight = 0
                                ' Continues scanning sText from the break that overflowed,
                                ' measuring only the stretch that begins at nCurrIndex.
                                ' nLastCurrHeight keeps the height from before the overflowing
                                ' step, for the debug text.
                                Do While nCurrHeight < nContainerHeight
                                    nLastLinePos = nBreakPos
                                    nBreakPos = InStr(nBreakPos + 1, sText, "<br>")
                                    If nBreakPos <> 0 Then
                                        nLastCurrHeight = nCurrHeight
                                        nCurrHeight = mnGetTextHeight(Left(Mid(sText, nCurrIndex), nBreakPos - nCurrIndex - 1), nFieldWidth, False, False)
                                    Else
                                        Exit Do
                                    End If
                                Loop
                                ' Positions taken from sText are applied to msCheckTextPB. Because
                                ' "$FF$" and "<br>" have the same length, they line up as long as
                                ' the first pass inserted no debug text.
                                msCheckTextPB = Left(msCheckTextPB, nLastLinePos - 1) _
                                              & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nContainerHeight) & "Höhe gesamt:" & gsCStr(nCheckHeight) & "Höhe (Teilstück):" & gsCStr(nLastCurrHeight) _
                                                        & "Breite:" & gsCStr(nFieldWidth) & "FontHeight:" & gsCStr(nCharRowHeight) & "AvgCharsPerRow:" & gsCStr(mlGetCharacterPerRow(moClientInfo, sText, gcCCur(nFieldWidth), True)), "") _
                                              & "$FF$" _
                                                & Mid(msCheckTextPB, nLastLinePos + 4)

                                ' As above, the check heights cancel; here the footer height is
                                ' subtracted twice.
                                mnCurrPageSize = nCheckHeight - nCurrHeight - nCheckHeight - 0 - 2 * mnCurrFooterHeight
                            End If
                        Case "HeaderFooterNew"
                            Dim bSearchContend As Boolean, nContainerRest As Double
                            nContainerRest = 0
                            bSearchContend = True
                            nCurrHeight = 0
                            nBreakPos = 0
                            If InStr(1, sText, "17", vbTextCompare) > 0 Then
                                sText = sText
                            End If
                            ' InStr plus 3 points at the closing ">" of "<br>", and a missing tag
                            ' gives 3, which the "> 3" test rejects. Each pass stores the previous
                            ' height in nContainerRest, so after the loop it holds the height up
                            ' to the last break that fitted.
                            Do While nCurrHeight < nContainerHeight
                                nLastLinePos = nBreakPos
                                nContainerRest = nCurrHeight
                                nBreakPos = InStr(nBreakPos + 1, sText, "<br>") + 3
                                If nBreakPos < Len(sText) And nBreakPos > 3 Then
                                    nCurrHeight = mnGetTextHeight(Left(sText, nBreakPos - 3), nFieldWidth, True, True)
                                Else
                                    bSearchContend = False
                                    Exit Do
                                End If
                                If nCurrHeight >= nContainerHeight Then bSearchContend = False
                            Loop

                            nCurrLinepos = Len(Left(sText, nLastLinePos))
                            If bSearchContend Then
                                mnCurrPageSize = nCheckHeight - nCurrHeight - nCheckHeight - 0 - mnCurrFooterHeight
                                msCheckTextPB = Left(sText, nLastLinePos - 1) & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nContainerHeight) & "Höhe gesamt:" & gsCStr(nCheckHeight) & "Höhe gerendert:" & gsCStr(nContainerRest) _
                                                    & "Breite:" & gsCStr(nFieldWidth) & "FontHeight:" & gsCStr(nCharRowHeight) & "AvgCharsPerRow:" & gsCStr(mlGetCharacterPerRow(moClientInfo, sText, gcCCur(nFieldWidth), True)), "") _
                                                    & ""
                                msTempText = Mid(sText, nLastLinePos)
                            Else
                                ' Falls back from line breaks to sentence ends: scanning restarts
                                ' at the last fitting "<br>", with its height, and looks for "."
                                ' instead.
                                nBreakPos = nLastLinePos
                                nCurrHeight = nContainerRest
                                Do While nCurrHeight < nContainerHeight
                                    nLastLinePos = nBreakPos
                                    nContainerRest = nCurrHeight
                                    nBreakPos = InStr(nBreakPos + 1, sText, ".")
                                    If nBreakPos < Len(sText) And nBreakPos > 1 Then
                                        nCurrHeight = mnGetTextHeight(Left(sText, nBreakPos - 1), nFieldWidth, True, True)
                                    Else
                                        Exit Do
                                    End If
                                Loop
                                nCurrLinepos = Len(Left(sText, nLastLinePos))
                                mnCurrPageSize = nCheckHeight - nCurrHeight - nCheckHeight - 0 - mnCurrFooterHeight
                                ' The page part keeps the period itself and the remainder starts
                                ' right after it. If even the first period overflows, nLastLinePos
                                ' is still the position of the last fitting "<br>". If that is 0,
                                ' the page part is empty and the whole text carries over.
                                msCheckTextPB = Left(sText, nLastLinePos) & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nContainerHeight) & "Höhe gesamt:" & gsCStr(nCheckHeight) & "Höhe gerendert:" & gsCStr(nContainerRest) _
                                                    & "Breite:" & gsCStr(nFieldWidth) & "FontHeight:" & gsCStr(nCharRowHeight) & "AvgCharsPerRow:" & gsCStr(mlGetCharacterPerRow(moClientInfo, sText, gcCCur(nFieldWidth), True)), "") _
                                    & ""
                                msTempText = Mid(sText, nLastLinePos + 1)
                            End If
                        Case "Combinations_Variants"
                            ' Breaks before table rows. Each prefix is measured up to and
                            ' including the "<" of the next "<tr>", and the cut goes before the
                            ' last row start that fitted.
                            Do While nCurrHeight < nContainerHeight
                                nLastLinePos = nBreakPos
                                nBreakPos = InStr(nBreakPos + 1, sText, "<tr>")
                                If nBreakPos < Len(sText) And nBreakPos <> 0 Then nCurrHeight = mnGetTextHeight(Left(sText, nBreakPos), nFieldWidth, False, False) Else Exit Do
                            Loop
                            nCurrLinepos = Len(Left(sText, nLastLinePos))
                            ' The fitting rows are closed with "</TABLE>" and the remainder gets a
                            ' new TABLE opening tag, so both halves render as tables. When even
                            ' the first row overflows, the page part is empty. Math.Max keeps
                            ' Mid's start at 1, because Mid raises an ArgumentException for a
                            ' start of 0.
                            msCheckTextPB = If(nLastLinePos = 0, "", Left(sText, nLastLinePos - 1) _
                                & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nContainerHeight) & "Höhe gesamt:" & gsCStr(nCheckHeight) & "Höhe:" & gsCStr(nCurrHeight) _
                                           & "Breite:" & gsCStr(nFieldWidth), "") _
                                   & "</TABLE>")
                            msTempText = "<TABLE width=100% CELLSPACING=1 CELLPADDING=1 >" + Mid(sText, Math.Max(nLastLinePos, 1))
                            mnCurrPageSize = nCheckHeight - nCurrHeight - nCheckHeight - 0 - mnCurrFooterHeight
                        Case "Combinations_Variants_Only_TR"
                            nCurrTextLineCounter = 0
                            ' Estimates the height instead of measuring it: each "<tr" found adds
                            ' one row of nCharRowHeight times mnToleranceFactor, plus 0.05.
                            ' Example: row height 0.5, factor 1.2 and three rows give 0.5*3*1.2 +
                            ' 0.15 = 1.95. Searching for "<tr" without ">" also matches rows that
                            ' carry attributes.
                            Do While nCurrHeight < nContainerHeight
                                nLastLinePos = nBreakPos
                                nBreakPos = InStr(nBreakPos + 1, sText, "<tr")
                                If nBreakPos < Len(sText) And nBreakPos <> 0 Then
                                    nCurrTextLineCounter = nCurrTextLineCounter + 1
                                    nCurrHeight = (nCharRowHeight * nCurrTextLineCounter * (mnToleranceFactor) + (nCurrTextLineCounter * 0.05))
                                Else
                                    Exit Do
                                End If
                            Loop
                            nCurrLinepos = Len(Left(sText, nLastLinePos))
                            ' When no row fits, the page part holds at most the debug text.
                            ' nLastLinePos is forced to 1 so that Mid below carries the whole text
                            ' over, wrapped in a new table tag.
                            If nLastLinePos = 0 Then
                                msCheckTextPB = "" & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nContainerHeight) & "Höhe gesamt:" & gsCStr(nCheckHeight) & "Höhe:" & gsCStr(nCurrHeight) _
                                                  & "Breite:" & gsCStr(nFieldWidth), "")
                                nLastLinePos = 1
                            Else
                                msCheckTextPB = Left(sText, nLastLinePos - 1) _
                                       & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nContainerHeight) & "Höhe gesamt:" & gsCStr(nCheckHeight) & "Höhe:" & gsCStr(nCurrHeight) _
                                                 & "Breite:" & gsCStr(nFieldWidth), "") _
                                         & "</TABLE>"
                            End If
                            msTempText = "<TABLE width=100% CELLSPACING=1 CELLPADDING=1 >" + Mid(sText, nLastLinePos)
                            mnCurrPageSize = nCheckHeight - nCurrHeight - nCheckHeight - 0 - mnCurrFooterHeight
                            ' The estimated height, including the row that overflowed, is stored
                            ' in mdCustomMaxTextFieldHeight.
                            mdCustomMaxTextFieldHeight = nCurrHeight
                        Case "CustomTableHTML"
                            nCurrTextLineCounter = 0
                            ' Uses the same row-count estimate as above, without the 0.05 per row.
                            ' The reopened table below uses zero cell spacing and padding.
                            Do While nCurrHeight < nContainerHeight
                                nLastLinePos = nBreakPos
                                nBreakPos = InStr(nBreakPos + 1, sText, "<tr")
                                If nBreakPos < Len(sText) And nBreakPos <> 0 Then
                                    nCurrTextLineCounter = nCurrTextLineCounter + 1
                                    nCurrHeight = (nCharRowHeight * nCurrTextLineCounter * (mnToleranceFactor))
                                Else
                                    Exit Do
                                End If
                            Loop
                            nCurrLinepos = Len(Left(sText, nLastLinePos))
                            If nLastLinePos = 0 Then
                                msCheckTextPB = "" & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nContainerHeight) & "Höhe gesamt:" & gsCStr(nCheckHeight) & "Höhe:" & gsCStr(nCurrHeight) _
                                                  & "Breite:" & gsCStr(nFieldWidth), "")
                                nLastLinePos = 1
                            Else
                                msCheckTextPB = Left(sText, nLastLinePos - 1) _
                                       & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nContainerHeight) & "Höhe gesamt:" & gsCStr(nCheckHeight) & "Höhe:" & gsCStr(nCurrHeight) _
                                                 & "Breite:" & gsCStr(nFieldWidth), "") _
                                         & "</TABLE>"
                            End If
                            msTempText = "<TABLE width=100%  CELLSPACING=0 CELLPADDING=0 >" + Mid(sText, nLastLinePos)
                            mnCurrPageSize = nCheckHeight - nCurrHeight - nCheckHeight - 0 - mnCurrFooterHeight
                        Case "SerialNumbers"
                            Do While nCurrHeight < nContainerHeight
                                nLastLinePos = nBreakPos
                                ' Semicolons separate the serial numbers. The semicolon inside
                                ' "FONT-SIZE:8pt;FONT-FAMILY" is removed from the copy that is
                                ' searched, so it is never taken as a break. Removing one
                                ' character shifts later positions back by one, which the +1 and
                                ' +2 below offset when that style occurs once before the list.
                                nBreakPos = InStr(nBreakPos + 1, sText.Replace("FONT-SIZE:8pt;FONT-FAMILY", "FONT-SIZE:8ptFONT-FAMILY"), ";")
                                If nBreakPos < Len(sText) And nBreakPos <> 0 Then nCurrHeight = mnGetTextHeight(Left(sText, nBreakPos), nFieldWidth, False, False) Else Exit Do
                            Loop
                            nCurrLinepos = Len(Left(sText, nLastLinePos))
                            ' With no fitting semicolon, nothing is printed here, the whole text
                            ' carries over and the page fill stays unchanged.
                            If nLastLinePos = 0 Then
                                msCheckTextPB = ""
                                msTempText = sText
                            Else
                                ' The page part keeps the semicolon and closes the cell, row and
                                ' table. The remainder reopens a table with the same row id and
                                ' cell style, so the list continues with identical formatting.
                                msCheckTextPB = Left(sText, nLastLinePos + 1) _
                                       & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nContainerHeight) & "Höhe gesamt:" & gsCStr(nCheckHeight) & "Höhe:" & gsCStr(nCurrHeight) _
                                                 & "Breite:" & gsCStr(nFieldWidth), "") _
                                         & "</TD></TR></TABLE>"
                                msTempText = "<TABLE  width=100% CELLSPACING=1 CELLPADDING=1 >" + _
                                    "<TR id='trSerialNumbers'><TD style='FONT-SIZE:8pt;FONT-FAMILY: arial' COLSPAN=2>" + Mid(sText, nLastLinePos + 2)
                                mnCurrPageSize = nCheckHeight - nCurrHeight - nCheckHeight - 0 - mnCurrFooterHeight
                            End If
                        Case "PosText"
                            'Dokumentbreite berücksichtigen - Positionstexte werden von mnFieldWidth beeinflusst

                            If InStr(1, sText, "Testartikel 2") > 0 Then
                                sText = sText
                            End If
                            ' PosText tries break kinds one after another: "<1LI>", "</div>",
                            ' "<br>", "<TR>", "<LI>", then spaces. It moves to the next kind only
                            ' when the current one yields no fitting cut. nPadHeight multiplies
                            ' every height and is fixed at 1.
                            nLastCurrHeight = 0
                            nPadHeight = 1
                            ' Each list item's height is the larger of two values: a row-count
                            ' estimate (items so far times the row height) and the measured height
                            ' of the text up to the marker. The "> 4" test ignores a marker within
                            ' the first four characters.
                            Do While nCurrHeight < nContainerHeight
                                nLastLinePos = nBreakPos
                                nLastCurrHeight = nCurrHeight
                                nBreakPos = InStr(nBreakPos + 1, sText, "<1LI>")
                                'Schätzen: Zeichen pro Zeile x Zeilenhöhe bei Zeilenumbruch !
                                If nBreakPos < Len(sText) And nBreakPos > 4 Then
                                    nCurrListItemRows = (nCurrListItemRows + 1)
                                    nCurrHeight = nCurrListItemRows * nCharRowHeight * nPadHeight
                                    nCurrListItemHeight = mnGetTextHeight(Left(sText, nBreakPos), nFieldWidth, True, True) * nPadHeight
                                    If nCurrListItemHeight > nCurrHeight Then nCurrHeight = nCurrListItemHeight
                                Else
                                    Exit Do
                                End If
                                '...je Listenelement

                            Loop
                            nCurrLinepos = Len(Left(sText, nLastLinePos))
                            If nLastLinePos > 0 Then
                                ' Here the debug text comes before the content rather than after
                                ' it. The cut goes right before the last marker whose prefix
                                ' fitted.
                                msCheckTextPB = IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nContainerHeight) & "Höhe gesamt:" & gsCStr(nCheckHeight) & "Höhe:" & gsCStr(nLastCurrHeight) _
                                           & "Höhe nä Umbruch:" & gsCStr(nCurrHeight) _
                                           & "Breite:" & gsCStr(nFieldWidth) _
                                           & "CharPerRow:" & gsCStr(mlGetCharacterPerRow(moClientInfo, Left(sText, nLastLinePos - 1), nFieldWidth, True)) _
                                           & "", "") _
                                      & Left(sText, nLastLinePos - 1)
                                ' The remainder reopens a list with "<ol>" if the text contains
                                ' "<ol>" anywhere, and with "<ul>" otherwise. The page fill grows
                                ' by the last height that fitted rather than being replaced.
                                msTempText = IIf(InStr(1, sText, "<ol>") > 0, "<ol>", "<ul>") & Mid(sText, nLastLinePos)
                                mnCurrPageSize = mnCurrPageSize + (nLastCurrHeight * nPadHeight)
                            Else
                                'Spalten nicht im Einzelnen, sondern über alles 
                                nCurrHeight = 0
                                nBreakPos = 0
                                ' Falls back to closing "</div>" tags. InStr plus 6 points just
                                ' past the tag, and a missing tag gives 6, which the test rejects.
                                ' Example: if the first div of "<div>A</div><div>B</div>" fits,
                                ' the candidate is 13, so the page part is "<div>A</div>" and the
                                ' remainder is "<div>B</div>".
                                Do While nCurrHeight < nContainerHeight
                                    nLastLinePos = nBreakPos
                                    nLastCurrHeight = nCurrHeight
                                    nBreakPos = InStr(nBreakPos + 1, sText, "</div>") + 6
                                    If nBreakPos < Len(sText) And nBreakPos > 6 Then
                                        nCurrListItemRows = (nCurrListItemRows + 1)
                                        nCurrHeight = nCurrListItemRows * nCharRowHeight * nPadHeight
                                        nCurrListItemHeight = mnGetTextHeight(Left(sText, nBreakPos), nFieldWidth, True, True) * nPadHeight
                                        If nCurrListItemHeight > nCurrHeight Then nCurrHeight = nCurrListItemHeight
                                    Else
                                        Exit Do
                                    End If
                                Loop
                                nCurrLinepos = Len(Left(sText, nLastLinePos))
                                If nLastLinePos > 0 Then
                                    msCheckTextPB = IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nContainerHeight) & "Höhe gesamt:" & gsCStr(nCheckHeight) & "Höhe:" & gsCStr(nLastCurrHeight) _
                                                 & "Höhe nä Umbruch:" & gsCStr(nCurrHeight) _
                                                 & "Breite:" & gsCStr(nFieldWidth) _
                                                 & "CharPerRow:" & gsCStr(mlGetCharacterPerRow(moClientInfo, Left(sText, nLastLinePos - 1), nFieldWidth, True)) _
                                                 & "", "") _
                                             & Left(sText, nLastLinePos - 1)
                                    msTempText = Mid(sText, nLastLinePos)
                                    mnCurrPageSize = mnCurrPageSize + (nLastCurrHeight * nPadHeight)
                                Else
                                    nCurrHeight = 0
                                    nBreakPos = 0
                                    ' Falls back to "<br>", where InStr plus 4 points past the
                                    ' tag. The page part drops the tag (nLastLinePos minus 5 ends
                                    ' just before it) and closes with "</DIV>", and the remainder
                                    ' reopens "<DIV>" after it. Example: "X<br>Y..." gives
                                    ' candidate 6, page part "X" and remainder "<DIV>Y...".
                                    Do While nCurrHeight < nContainerHeight
                                        nLastLinePos = nBreakPos
                                        nLastCurrHeight = nCurrHeight
                                        nBreakPos = InStr(nBreakPos + 1, sText, "<br>") + 4
                                        If nBreakPos < Len(sText) And nBreakPos > 4 Then
                                            nCurrHeight = mnGetTextHeight(Left(sText, nBreakPos), nFieldWidth, True, True) * nPadHeight
                                        Else
                                            Exit Do
                                        End If
                                    Loop
                                    nCurrLinepos = Len(Left(sText, nLastLinePos))
                                    If nLastLinePos > 0 Then
                                        msCheckTextPB = Left(sText, nLastLinePos - 5) _
                                                     & "</DIV>" _
                                                     & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nContainerHeight) & "Höhe gesamt:" & gsCStr(nCheckHeight) & "Höhe:" & gsCStr(nLastCurrHeight) _
                                                         & "Breite:" & gsCStr(nFieldWidth) _
                                                         & "", "") _
                                                     & ""
                                        msTempText = "<DIV>" + Mid(sText, nLastLinePos + 0)
                                        mnCurrPageSize = mnCurrPageSize + (nLastCurrHeight * nPadHeight)
                                    Else
                                        Dim nStartPos As Integer, nEndPos As Integer, sUntilStart As String
                                        nCurrHeight = 0
                                        nBreakPos = 0
                                        ' Falls back to "<TR>" rows, measured with
                                        ' mdGetBrowserTextHeight, which takes the width as a
                                        ' string.
                                        Do While nCurrHeight < nContainerHeight
                                            nLastLinePos = nBreakPos
                                            nLastCurrHeight = nCurrHeight
                                            nBreakPos = InStr(nBreakPos + 1, sText, "<TR>")
                                            If nBreakPos < Len(sText) And nBreakPos > 4 Then
                                                nCurrHeight = mdGetBrowserTextHeight(Left(sText, nBreakPos), gsCStr(nFieldWidth))
                                            Else
                                                Exit Do
                                            End If
                                        Loop
                                        nCurrLinepos = Len(Left(sText, nLastLinePos))
                                        If nLastLinePos > 0 Then
                                            ' The fitting rows are followed by a filler row of
                                            ' full height and "</TABLE>". The remainder starts
                                            ' with a copy of the text's first "<TABLE...>" opening
                                            ' tag, attributes included, followed by the rows from
                                            ' the cut on. If the text has no "<TABLE", nStartPos
                                            ' is 0 and InStr raises an ArgumentException for a
                                            ' start of 0, which the Catch logs.
                                            msCheckTextPB = Left(sText, nLastLinePos - 1) & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nContainerHeight) & "Höhe gesamt:" & gsCStr(nCheckHeight) & "Höhe:" & gsCStr(nLastCurrHeight) _
                                                          & "Breite:" & gsCStr(nFieldWidth) _
                                                          & "", "") _
                                                          & "<TR height=100%><TD>&nbsp;</TD></TR>" _
                                                      & "</TABLE>"
                                            nStartPos = InStr(1, sText, "<TABLE")
                                            nEndPos = InStr(nStartPos, sText, ">", vbTextCompare)
                                            sUntilStart = Mid(sText, nStartPos, (nEndPos - nStartPos + 1))
                                            msTempText = sUntilStart & Mid(sText, nLastLinePos)
                                            ' Unlike the other PosText cuts, this one sets the
                                            ' page fill the way the table types do: minus the
                                            ' measured height minus the footer.
                                            mnCurrPageSize = nCheckHeight - nCurrHeight - nCheckHeight - 0 - mnCurrFooterHeight
                                        Else
                                            nCurrHeight = 0
                                            nBreakPos = 0
                                            ' Falls back to "<LI>" items, estimated the same way
                                            ' as "<1LI>".
                                            Do While nCurrHeight < nContainerHeight
                                                nLastLinePos = nBreakPos
                                                nLastCurrHeight = nCurrHeight
                                                nBreakPos = InStr(nBreakPos + 1, sText, "<LI>")
                                                'Schätzen: Zeichen pro Zeile x Zeilenhöhe bei Zeilenumbruch !
                                                If nBreakPos < Len(sText) And nBreakPos > 4 Then
                                                    nCurrListItemRows = (nCurrListItemRows + 1)
                                                    nCurrHeight = nCurrListItemRows * nCharRowHeight * nPadHeight
                                                    nCurrListItemHeight = mnGetTextHeight(Left(sText, nBreakPos), nFieldWidth, True, True) * nPadHeight
                                                    If nCurrListItemHeight > nCurrHeight Then nCurrHeight = nCurrListItemHeight
                                                Else
                                                    Exit Do
                                                End If
                                                '...je Listenelement

                                            Loop
                                            nCurrLinepos = Len(Left(sText, nLastLinePos))
                                            If nLastLinePos > 0 Then
                                                msCheckTextPB = IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nContainerHeight) & "Höhe gesamt:" & gsCStr(nCheckHeight) & "Höhe:" & gsCStr(nLastCurrHeight) _
                                                           & "Höhe nä Umbruch:" & gsCStr(nCurrHeight) _
                                                           & "Breite:" & gsCStr(nFieldWidth) _
                                                           & "CharPerRow:" & gsCStr(mlGetCharacterPerRow(moClientInfo, Left(sText, nLastLinePos - 1), nFieldWidth, True)) _
                                                           & "", "") _
                                                      & Left(sText, nLastLinePos - 1)
                                                msTempText = IIf(InStr(1, sText, "<ol>") > 0, "<ol>", "<ul>") & Mid(sText, nLastLinePos)
                                                mnCurrPageSize = mnCurrPageSize + (nLastCurrHeight * nPadHeight)


                                            Else
                                                nCurrHeight = 0
                                                nBreakPos = 0
                                                ' The last fallback splits at spaces. Plus 1 points
                                                ' past the space, so the page part ends with the
                                                ' space and is closed with "</DIV>", and the
                                                ' remainder reopens "<DIV>". The page fill grows by
                                                ' the measured height of the page part.
                                                Do While nCurrHeight < nContainerHeight
                                                    nLastLinePos = nBreakPos
                                                    nLastCurrHeight = nCurrHeight
                                                    nBreakPos = InStr(nBreakPos + 1, sText, " ") + 1
                                                    If nBreakPos < Len(sText) And nBreakPos > 1 Then
                                                        nCurrHeight = mnGetTextHeight(Left(sText, nBreakPos), nFieldWidth, True, True) * nPadHeight
                                                    Else
                                                        Exit Do
                                                    End If
                                                Loop
                                                nCurrLinepos = Len(Left(sText, nLastLinePos))
                                                If nLastLinePos > 0 Then
                                                    msCheckTextPB = Left(sText, nLastLinePos - 1) _
                                                                 & "</DIV>" _
                                                                 & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nContainerHeight) & "Höhe gesamt:" & gsCStr(nCheckHeight) & "Höhe:" & gsCStr(nLastCurrHeight) _
                                                                     & "Breite:" & gsCStr(nFieldWidth) _
                                                                     & "", "") _
                                                                 & ""
                                                    msTempText = "<DIV>" + Mid(sText, nLastLinePos + 0)
                                                    mnCurrPageSize = mnCurrPageSize + (mnGetTextHeight(Left(sText, nLastLinePos), nFieldWidth, True, True) * nPadHeight)
                                                Else
                                                    ' Not even the first word fits: nothing is printed
                                                    ' here, the whole text carries over, and the page
                                                    ' fill still grows by the full text height.
                                                    msCheckTextPB = ""
                                                    msTempText = sText
                                                    mnCurrPageSize = mnCurrPageSize + (mnGetTextHeight(sText, nFieldWidth, True, True) * nPadHeight)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                    End Select 'SELECT CASE sTextType
                    ' These counters are reset only after a split attempt, never on the path where
                    ' the text fits or where no space is left.
                    mnCurrPageRestHeight = 0
                    mdCalculatedMaxOffsetHeight = 0
                    mnMaxTextLen = 0
                End If
            Else
                msCheckTextPB = sText

            End If

        Catch ex As Exception
            ' The error is logged and swallowed. The caller gets whatever result had been assigned
            ' so far, and msTempText or mnCurrPageSize may already have changed.
            moClientInfo.LogSysEvent("Error in msCheckTextPB:" & vbCrLf & ex.Message)
        End Try
    End Function

End Class
