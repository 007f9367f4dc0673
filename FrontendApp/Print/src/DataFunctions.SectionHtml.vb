' Renders one section of a print form as an HTML table and works out the running totals used at
' page breaks. gsGetSectionHTML reads the distinct design rows of the section from
' tdPrintFormsMemberContent. Depending on the section type, it renders those rows once per order
' position, once per tax entry or once in total, and msGetHtmlRow supplies each row's markup.
' While positions are rendered, shared fields of the class track page height, page count, the page
' sum and cCarrierLast, and page breaks are placed either before or after a row.
' mbCheckDataCodeInDesign tells whether a price or discount field appears at or above a row, and
' mcGetCarrier sums position amounts up to an index to set cCarrierLast.
Imports System
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.CollectionMgr
Imports dorrador.BusinessTasks.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.BusinessTasks
Imports dorrador.ModuleSalesAdmin


Partial Public Class DataFunctions


    'Vars for number of positions
    'Current order-pos object

    Public Function gsGetSectionHTML(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal nMemberID As Integer, _
              ByVal sFormID As String, ByVal sPreview As String) As String
        ' rs is declared outside the Try so the Catch can close it. The method returns an empty
        ' string when the section is not shown on the current page, and hands data sources other
        ' than orders to gsGetSectionHTMLRs.
        Dim rs As dorrador.Sys.Data.Recordset = Nothing
        Try


            Dim nMemberTypeID As Integer, nRow As Integer, sHTML As String
            Dim sTopOffset As Double, nCounter As Integer
            Dim bLastPos As Boolean
            Dim _sHTML As New Sys.Tools.FastString, sWhere As String, sOrder As String, nCurrPageHeightLastPos As Double
            Dim bFirstPos As Boolean
            Dim _dblLastRowHeight As Double

            ' The start time feeds the timer in debug rows, and the preview flag and form ID are
            ' stored in fields for the helper methods called below.
            dtDebugStartTime = DateTime.Now
            mbIsPreview = gbCBool(sPreview)
            mlCurrFormID = glCInt(sFormID)

            'check if section should be displayed on specific pages
            If mbCheckSectionPageDisplay(oClientInfo, nMemberID, sFormID, "") = False Then Return ""

            'reset initstates
            If mbInitState = False Then
                mbInitGlobals(oClientInfo, nMemberID, sFormID, sPreview)
            End If

            ' Only the order data source is handled here, so none of the position, tax or
            ' page-break logic below runs for other modes.
            If glDataSourceMode <> wfDesignModeEnum.Order Then
                Return gsGetSectionHTMLRs(oClientInfo, nMemberID, sFormID, sPreview)
            End If

            If mbInitState = False Then
                mbInitGlobals(oClientInfo, nMemberID, sFormID, sPreview)
            End If

            ' The cached member type selects the branch below: 99 positions, 100 taxes, 5 page
            ' footer, anything else plain rows. Type 4 also stores its result as the page header.
            nMemberTypeID = glCInt(DataMethods.gsGetDBValueCache(oClientInfo, "MemberTypeID", "tdPrintFormMembers", "MemberID=" & gsCStr(nMemberID), "", wfEnumDataSources.TableCached))
            Me.mnMemberTypeID = nMemberTypeID
            Me.msCurrMemberID = gsCStr(nMemberID)

            ' nPosCounter counts only non-deleted positions and is compared with lOrderPosCount to
            ' find the final one.
            Dim nPosCounter As Integer = 0
            mbPageBreak = False

            sWhere = "MemberID=" & gsCStr(nMemberID)
            ' Grouping by Row yields each design row number once, in ascending order, however many
            ' cells that row has.
            sOrder = "SELECT Row FROM tdPrintFormsMemberContent " & _
                       " WHERE " & sWhere & " GROUP BY Row " & _
                       " ORDER BY Row "

            rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sOrder)

            ' The outer table fills the section, and a visible border is added only when custom
            ' debugging is on.
            _sHTML.bAppend(vbCrLf & "<TABLE " & IIf(mbCustomDebug, " BORDER ", "") & msFormFontFamily & " 1border height='100%' width='100%' CELLSPACING='0' CELLPADDING='0' " & msFormSTDFontSize & ">" & vbCrLf)

            Select Case nMemberTypeID
                Case 99 'PositionsMember

                    ' Row 1 is rendered once as the column header of the positions table and kept
                    ' in msPosTableHeader for the first-position break handling below.
                    sHTML = msGetHtmlRow(oClientInfo, nMemberID, 1)
                    _sHTML.bAppend(sHTML & vbCrLf)
                    Me.msPosTableHeader = sHTML

                    ' Skips the first record so each position renders only the rows after the
                    ' header; the same skip follows every MoveFirst at the end of a position.
                    rs.MoveNext()
                    ' bFirstPos is cleared after a page-break position emits its break and set
                    ' again by any other position type, so consecutive page-break positions
                    ' produce a single break.
                    bFirstPos = True
                    Me.mbDisplayCarrier = True
                    Me.mbPriceSFound = True
                    ' mlLastPBType records where the last automatic break went: 1 before a row, 2
                    ' after it, 0 none yet.
                    mlLastPBType = 0

                    Debug.Print("lOrderPosCount (without del-pos):" & lOrderPosCount)
                    mbCheckCustomReorder(oClientInfo, nMemberID)

                    ' Runs over every position index, deleted ones included, which are skipped
                    ' inside; lOrderPosCounter is not a local variable.
                    Dim nPosCount As Integer = lOrderPosCount - 1
                    For lOrderPosCounter = 0 To nPosCount
                        mbPositionsRunning = True
                        If Me.lOrderDataType = wfEnOderDataType.Sales Then
                            oCurrOrderPos = oSalesOrder.Positions.oItem(lOrderPosCounter).oMember
                        Else
                            oCurrOrderPos = oPurchaseOrder.Positions.oItem(lOrderPosCounter).oMember
                        End If
                        If oCurrOrderPos.lProp("PosDeleted", 0) = wfEnBoolean.wfFalse Then
                            Dim nPosType As Integer
                            nPosType = oCurrOrderPos.lProp("PosType", 0)
                            Dim cColPriceS As Decimal
                            nPosCounter += 1
                            ' Only ordinary and ticket positions add price plus discount to the
                            ' page sum shown in debug rows; the sum is reset to zero when a break
                            ' is placed after a row.
                            If nPosType = wfEnOrderPosTypes.OrderPos Or nPosType = wfEnOrderPosTypes.OrderPosOnTicket Then
                                cColPriceS = Me.cOrderPosPageSum
                                Me.cOrderPosPageSum += oCurrOrderPos.cProp("PriceS", 0) + oCurrOrderPos.cProp("DiscountS", 0)
                            End If
                            nCounter = 0
                            ' Walks the remaining design rows for the current position; the
                            ' recordset is rewound after the loop.
                            Do While rs.EOF = False
                                nCounter += 1
                                ' With design rows 1, 2 and 3, RecordCount is 3 and the header is
                                ' skipped. So nCounter 1 is row 2, and nCounter 2 is row 3, which
                                ' equals RecordCount - 1 and marks the last design row of the
                                ' position.
                                mbLastPosDesignRow = nCounter = rs.RecordCount - 1
                                ' mbLastPosition becomes true on the last design row once
                                ' nPosCounter reaches lOrderPosCount, and it steers the header
                                ' repeat and break placement below.
                                If nPosCounter = lOrderPosCount Then
                                    If mbLastPosDesignRow Then mbLastPosition = True

                                    If mbLastPosDesignRow And Not (mlLastPBType = 1) Then
                                        Me.mbDisplayCarrier = False
                                    End If
                                Else
                                    Me.mbDisplayCarrier = True
                                End If
                                Me.mbDisplayCarrier = False

                                Select Case nPosType
                                    Case wfEnOrderPosTypes.PageBreak
                                        ' This case runs once per design row for the same
                                        ' page-break position, so without the bFirstPos check one
                                        ' page-break position would emit one break per design row.
                                        If bFirstPos Then
                                            ' wohl Schnittstellenfehler der Verkaufserfassung, Doppel vorhandene Seitenumbüche werden doppelt exportiert
                                            Me.mbDisplayCarrier = True

                                            ' The total at a manual break covers only the
                                            ' positions before this one; for index 0 the argument
                                            ' is -1 and mcGetCarrier returns 0.
                                            Me.cCarrierLast = Me.mcGetCarrier(oClientInfo, lOrderPosCounter - 1)
                                            ' A manual break starts the new page height at 0, not
                                            ' at the page start height that automatic breaks use.
                                            Me.mnCurrPageSize = 0
                                            bFirstPos = False
                                            Me.mbPageBreak = True
                                            Me.mbRepeatPosTableHeader = True
                                            _sHTML.bAppend(msGetPageBreak(oClientInfo, nMemberID, sFormID, sPreview))

                                            Me.mnPageCounter += 1
                                        Else
                                            ' Doppelter Seitenumbruch, ignorieren
                                        End If
                                    Case Else
                                        bFirstPos = True
                                        Me.mbRepeatPosTableHeader = False

                                    ' dblActPageHeight keeps the page height before this row is
                                    ' added, so the row's own height can be carried to the next
                                    ' page if the break goes before it.
                                    sHTML = ""
                                    Dim dblActPageHeight As Double = mnCurrPageSize

                                    sHTML = sHTML & vbCrLf & msGetHtmlRow(oClientInfo, nMemberID, rs.Fields("Row").lValue)


                                    Dim dblNewPageHeight As Double = 0
                                    Dim dblMaxOffset As Double = 0
                                    ' Adds the largest field offset held in
                                    ' mdCalculatedMaxOffsetHeight to the page height, then resets
                                    ' the per-row measurements so the next row starts from zero.
                                    dblNewPageHeight = mnAddToCurrPageHeight(gsCStr(Me.mdCalculatedMaxOffsetHeight), True)
                                    dblMaxOffset = mdCalculatedMaxOffsetHeight
                                    Me.mdCalculatedMaxOffsetHeight = 0
                                    mnMaxTextLen = 0
                                    ' In debug mode a zero-height row with page measures, totals
                                    ' and elapsed time is appended after the row.
                                    If mbDebug Then
                                        ts = DateTime.Now.Subtract(dtDebugStartTime)
                                        sHTML = sHTML & "<TR height=0><TD height=0 style='font-size:6pt' colspan=10><b> PageHeight:" & gsFormatNumber(mnCurrPageSize, 2) & " / MaxFeld-Offset:" & dblMaxOffset & " / NewPageHeight:" & dblNewPageHeight & " / MaxColWidth:" & gsFormatNumber(mnMaxTextLenColWidth, 2) & " / MinRowHeight:" & Me.mdMinRowHeight & " / CharWidth:" & gsCStr(nCharWith) & " / Carrier, CurrOrderSum:" & gsFormatNumber(cCarrierLast, 2) & "," & gsFormatNumber(gcCCur(Me.cOrderPosPageSum), 2) & " / CurrPage:" & gsCStr(Me.mnPageCounter) & " / Timer:" & gsCStr(ts.Seconds & "," & ts.Milliseconds & "s") & " / PriceS_found:" & gsCStr(Me.mbCheckDataCodeInDesign(oClientInfo, nMemberID, nCounter, "PriceS")) & " / BrowserRowHeight:" & _dblLastRowHeight & "</b></TD><TR>"
                                    End If

                                    ' In preview, after the last design row of a position, a
                                    ' button is added to insert or remove a page break after it.
                                    If bMakePreviewPBButtons And mbLastPosDesignRow Then

                                        If lOrderPosCounter < nPosCount Then
                                            If Me.lOrderDataType = wfEnOderDataType.Sales Then
                                                Dim nCurrOrderPosID = lOrderPosCounter + 1
                                                ' Scans forward to the first non-deleted position;
                                                ' the scan stops at index nPosCount even if that one
                                                ' is deleted, and the deleted check below then
                                                ' counts it as last.
                                                While nCurrOrderPosID <> nPosCount
                                                    If oSalesOrder.Positions.oItem(nCurrOrderPosID).oMember.lProp("PosDeleted", 0) <> wfEnBoolean.wfTrue Then
                                                        Exit While
                                                    End If
                                                    nCurrOrderPosID += 1
                                                End While
                                                ' bLastPos shows the insert button unless the next
                                                ' remaining position has type 6 and is not deleted,
                                                ' in which case the remove button is shown.
                                                bLastPos = (oSalesOrder.Positions.oItem(nCurrOrderPosID).oMember.lProp("PosType", 0) <> 6) Or oSalesOrder.Positions.oItem(nCurrOrderPosID).oMember.lProp("PosDeleted", 0) = wfEnBoolean.wfTrue
                                            Else
                                                Dim nCurrOrderPosID = lOrderPosCounter + 1
                                                While nCurrOrderPosID <> nPosCount
                                                    If oPurchaseOrder.Positions.oItem(nCurrOrderPosID).oMember.lProp("PosDeleted", 0) <> wfEnBoolean.wfTrue Then
                                                        Exit While
                                                    End If
                                                    nCurrOrderPosID += 1
                                                End While
                                                bLastPos = (oPurchaseOrder.Positions.oItem(nCurrOrderPosID).oMember.lProp("PosType", 0) <> 6) Or oPurchaseOrder.Positions.oItem(nCurrOrderPosID).oMember.lProp("PosDeleted", 0) = wfEnBoolean.wfTrue
                                            End If
                                        Else
                                            ' The final index has no following position, so the
                                            ' insert button is shown.
                                            If lOrderPosCounter = nPosCount Then
                                                bLastPos = True
                                            End If

                                        End If

                                        ' Both buttons call page script functions with the
                                        ' position ID, order ID and data source type, and their
                                        ' labels go through the dictionary for translation.
                                        If bLastPos Then
                                            sHTML = sHTML & "<TR height=0><TD height=0  colspan=10><BUTTON 1style='height:16px' id='cmdInsertPBAfterPos_" & lOrderPosCounter & "' onclick=""try{mAddOrderPageBreak(" & oCurrOrderPos.lProp("OrderPosID", 0) & "," & oCurrOrderPos.lProp("OrderID", 0) & ",'" & gsDataSourceType & "')}catch(e){};"" ><FONT style='font-size:12px'>" & Sys.Main.Dictionary.gsTranslate(oClientInfo, "Seitenumbruch einfügen") & "</FONT></BUTTON></TD><TR>"
                                        Else
                                            sHTML = sHTML & "<TR height=0><TD height=0  colspan=10><BUTTON  1style='height:16px' id='cmdDelPBAfterPos_" & lOrderPosCounter & "' onclick=""try{mDelOrderPageBreak(" & oCurrOrderPos.lProp("OrderPosID", 0) & "," & oCurrOrderPos.lProp("OrderID", 0) & ",'" & gsDataSourceType & "')}catch(e){};"" ><FONT style='font-size:12px'>" & Sys.Main.Dictionary.gsTranslate(oClientInfo, "Seitenumbruch entfernen") & "</FONT></BUTTON></TD><TR>"
                                        End If
                                    End If

                                    ' Page height including this row, used both for the
                                    ' room-above-footer test and to carry the row's height to the
                                    ' next page.
                                    Dim nCurrPageHeightLastLine As Double
                                    nCurrPageHeightLastLine = mnCurrPageSize
                                    Debug.Print("mbLastPosition=" & mbLastPosition & ",mbLastPosDesignRow=" & mbLastPosDesignRow)

                                    ' A break is placed when mbCheckPageBreak returns true or when
                                    ' mbRepeatLastDesignRow asks for the same design row to be
                                    ' rendered again on the next pass.
                                    If mbCheckPageBreak(sFormID, nMemberTypeID) Or Me.mbRepeatLastDesignRow Then

                                        ' The header repeats on the new page unless this is the
                                        ' last design row of the last position, since no table
                                        ' rows follow then.
                                        Me.mbRepeatPosTableHeader = (mbLastPosition = False) Or (Not mbLastPosDesignRow And mbLastPosition)

                                        ' The break goes before this row unless a repeat is
                                        ' pending, or this is the last position and the page
                                        ' height is still below form height minus footer height;
                                        ' otherwise the break goes after the row.
                                        If Not mbRepeatLastDesignRow And (mbLastPosition = False Or nCurrPageHeightLastLine >= myVal(Me.msFormHeight) - mnGetCurrFooterHeight(sFormID)) Then
                                            ' Row - 1 checks only the rows above the current one.
                                            ' If a price field is found there, the current
                                            ' position's amount joins the total at the break;
                                            ' otherwise only earlier positions count.
                                            If mbCheckDataCodeInDesign(oClientInfo, nMemberID, rs("Row").lValue - 1, "PriceS") Then
                                                Me.cCarrierLast = Me.mcGetCarrier(oClientInfo, lOrderPosCounter)
                                                ' mcGetCarrier includes the discount by default, so
                                                ' the current discount is taken out again when no
                                                ' row above prints it.
                                                If mbCheckDataCodeInDesign(oClientInfo, nMemberID, rs("Row").lValue - 1, "DiscountS") = False Then
                                                    Me.cCarrierLast = Me.cCarrierLast - oCurrOrderPos.cProp("DiscountS", 0)
                                                End If
                                            Else
                                                Me.cCarrierLast = Me.mcGetCarrier(oClientInfo, lOrderPosCounter - 1)
                                            End If
                                            Me.mbRepeatPosTableHeader = True 'wieder anzeigen des tableheaders...3185
                                            If Me.mbDebug Then sHTML = "<TR height=0><TD height=0 style='font-size:6pt' colspan=8><b>PB >before< next pos</b></TD><TR>" & sHTML
                                            Me.mbDisplayCarrier = True
                                            ' Applies only to the first design row of the first
                                            ' non-deleted position, when the header is the only
                                            ' row appended so far.
                                            If nPosCounter = 1 And nCounter = 1 Then
                                                Dim _sToCut As String = ""
                                                _sToCut = _sHTML.sString
                                                _sHTML.bClear()
                                                _sHTML.bAppend(Replace(_sToCut, Me.msPosTableHeader, "", True))
                                            End If
                                            ' The break markup is placed in front of the row, so
                                            ' the row itself opens the new page.
                                            sHTML = msGetPageBreak(oClientInfo, nMemberID, sFormID, sPreview) & sHTML
                                            Debug.Print("Pagebreak >vor< letzter Pos")

                                            Me.mlLastPBType = 1
                                            Me.mnPageCounter += 1
                                            ' The new page starts with this row's height plus the
                                            ' start heights. For example, a row that took the page
                                            ' from 200 to 230 carries 30 plus the page and
                                            ' first-page start heights.
                                            Me.mnCurrPageSize = (nCurrPageHeightLastLine - dblActPageHeight) + mnGetPageStartHeight(sFormID, True) + Me.mdFirstPageStartHeight

                                        Else
                                            'Last pos and not breakable
                                            If mbCheckDataCodeInDesign(oClientInfo, nMemberID, rs("Row").lValue - 1, "PriceS") Then
                                                ' Break after the row: the same total rule as above
                                                ' applies, but the page sum restarts at zero and the
                                                ' next page holds only its start height.
                                                Me.cCarrierLast = Me.mcGetCarrier(oClientInfo, lOrderPosCounter)
                                                If mbCheckDataCodeInDesign(oClientInfo, nMemberID, rs("Row").lValue - 1, "DiscountS") = False Then
                                                    Me.cCarrierLast = Me.cCarrierLast - oCurrOrderPos.cProp("DiscountS", 0)
                                                End If
                                            Else
                                                Me.cCarrierLast = Me.mcGetCarrier(oClientInfo, lOrderPosCounter - 1)
                                            End If
                                            cOrderPosPageSum = 0
                                            If mbDebug Then sHTML = "<TR height=0><TD height=0 style='font-size:6pt' colspan=8><b>PB >after< next pos</b></TD><TR>" & sHTML
                                            ' A pending repeat still needs the header on the next
                                            ' page even though the break follows the row.
                                            If mbRepeatLastDesignRow Then
                                                Me.mbRepeatPosTableHeader = True
                                            End If
                                            Me.mbDisplayCarrier = True
                                            sHTML = sHTML & msGetPageBreak(oClientInfo, nMemberID, sFormID, sPreview)
                                            Debug.Print("Pagebreak >nach< letzter Pos")

                                            Me.mlLastPBType = 2
                                            Me.mnPageCounter += 1
                                            Me.mnCurrPageSize = mnGetPageStartHeight(sFormID, True)

                                        End If
                                    Else
                                        ' Without a break, no total is shown after this row.
                                        Me.mbDisplayCarrier = False
                                    End If

                                    _sHTML.bAppend(vbCrLf & sHTML & vbCrLf)
                                End Select
                                ' When a repeat was requested the recordset is not advanced, so
                                ' the same design row runs again. The flag is cleared right after,
                                ' so each request repeats the row only once, and
                                ' mbInRepeatLastDesignRow tells the next pass that it is a repeat.
                                If Not mbRepeatLastDesignRow Then
                                    rs.MoveNext()
                                End If
                                Me.mbInRepeatLastDesignRow = mbRepeatLastDesignRow
                                Me.mbRepeatLastDesignRow = False
                                ' mbPriceSFound is true only for the first design row processed in
                                ' the whole loop.
                                Me.mbPriceSFound = False
                            Loop
                            mbLastPosDesignRow = False
                            ' Rewinds and skips the header record again so the next position
                            ' starts at its first detail row.
                            rs.MoveFirst()
                            rs.MoveNext()
                            nCounter = 0
                        End If
                        If lOrderPosCounter = nPosCount Then Exit For
                    Next
                    mbPositionsRunning = False
                    rs.Close()
                Case 100 'TaxMember
                    ' Each tax entry renders all design rows once, with oCurrSalesTax or
                    ' oCurrPurchaseTax set to the entry being printed.
                    Select Case Me.lOrderDataType
                        Case wfEnOderDataType.Sales
                            Dim x2 As Integer
                            For x2 = 0 To oSalesOrder.Taxes.lCount - 1

                                oCurrSalesTax = oSalesOrder.Taxes.oItem(x2)

                                ' For net prices the tax value is subtracted from the base on the
                                ' tax object itself; for gross prices the base is left as it is.
                                If Me.oSalesOrder.oMember.lProp("PriceType", 0) = wfNetPriceType.Gross Then
                                    'do nothing debug only
                                Else
                                    oCurrSalesTax.cTaxBase -= oCurrSalesTax.cTaxValue
                                End If
                                While rs.EOF = False
                                    _sHTML.bAppend(vbCrLf & msGetHtmlRow(oClientInfo, nMemberID, rs.Fields("Row").lValue) & vbCrLf)
                                    rs.MoveNext()
                                End While
                                ' Rewinds so the next tax entry renders the same rows.
                                rs.MoveFirst()


                            Next
                        Case wfEnOderDataType.Purchase
                            Dim x2 As Integer
                            For x2 = 0 To oPurchaseOrder.Taxes.lCount - 1

                                oCurrPurchaseTax = oPurchaseOrder.Taxes.oItem(x2)
                                If Me.oPurchaseOrder.oMember.lProp("PriceType", 0) = wfNetPriceType.Gross Then
                                    'do nothing debug only
                                Else
                                    oCurrPurchaseTax.cTaxBase -= oCurrPurchaseTax.cTaxValue
                                End If
                                While rs.EOF = False
                                    _sHTML.bAppend(vbCrLf & msGetHtmlRow(oClientInfo, nMemberID, rs.Fields("Row").lValue) & vbCrLf)
                                    rs.MoveNext()
                                End While
                                rs.MoveFirst()


                            Next

                    End Select
                    rs.Close()

                Case 5 'PageFooter

                    ' Footer rows are rendered once each, with no height tracking or page breaks.
                    While rs.EOF = False
                        nRow = rs.Fields("Row").lValue
                        sHTML = msGetHtmlRow(oClientInfo, nMemberID, nRow)
                        _sHTML.bAppend(vbCrLf & sHTML & vbCrLf)
                        rs.MoveNext()
                    End While
                    rs.Close()

                Case Else

                    While rs.EOF = False
                        nRow = rs.Fields("Row").lValue
                        sHTML = msGetHtmlRow(oClientInfo, nMemberID, nRow)
                        ' A row containing the HEIGHT:MAX marker is replaced by markup that closes
                        ' the inner table, adds a 100% high filler row and opens a new table,
                        ' pushing the following rows to the bottom of the section.
                        If InStr(1, sHTML, "HEIGHT:MAX", False) > 0 Then
                            sHTML = "</Table></td></tr><TR height=100%><TD width='*'>&nbsp;</TD></TR><tr><td><Table height='100%' width='100%' CELLSPACING='0' CELLPADDING='0' " & Me.msFormSTDFontSize & ">"
                        End If

                        If Me.mbDebug Then
                            sHTML = sHTML & "<TR height=0><TD height=0 style='font-size:6pt' colspan=8><b> Höhe bisher:" & gsFormatNumber(mnCurrPageSize, 2) & " + MaxFeld-Offset:" & gsFormatNumber(mdCalculatedMaxOffsetHeight, 2) & " / Breite-MaxSpalte:" & gsFormatNumber(mnMaxTextLenColWidth, 2) & " / Char-width:" & gsCStr(nCharWith) & "</b></TD><TR>"
                        End If

                        Me.mnAddToCurrPageHeight(gsCStr(Me.mdCalculatedMaxOffsetHeight), True)
                        mdCalculatedMaxOffsetHeight = 0
                        mnMaxTextLen = 0

                        ' While mbRepeatLastHeaderDesignRow is set the recordset stays on the row,
                        ' so it is rendered again after the page break appended below.
                        If Me.mbRepeatLastHeaderDesignRow = False Then
                            rs.MoveNext()
                        End If

                        If Me.mbRepeatLastHeaderDesignRow Then

                            If Me.mbDebug Then sHTML = "<TR height=0><TD height=0 style='font-size:6pt' colspan=8><b>PB >before< next pos</b></TD><TR>" & sHTML

                            Me.mbRepeatLastHeaderDesignRow = False
                            sHTML = sHTML & msGetPageBreak(oClientInfo, nMemberID, sFormID, sPreview)
                            Me.mlLastPBType = 1
                            Me.mnPageCounter += 1
                            ' nCurrPageHeightLastPos and sTopOffset are not assigned in this
                            ' method and still hold 0, so the new page height comes from the start
                            ' heights alone.
                            Me.mnCurrPageSize = (nCurrPageHeightLastPos - sTopOffset) + mnGetPageStartHeight(sFormID, True) + Me.mdFirstPageStartHeight
                        End If
                        Me.mbRepeatLastHeaderDesignRow = False

                        _sHTML.bAppend(vbCrLf & sHTML & vbCrLf)
                    End While
                    rs.Close()
            End Select

            _sHTML.bAppend("</TABLE>")

            ' For a type 4 section the finished HTML is also kept in msPageHeader.
            If nMemberTypeID = 4 Then
                Me.msPageHeader = _sHTML.sString
            End If

            Return _sHTML.sString
        Catch ex As Exception
            ' Errors are logged with the member ID, the recordset is closed and the exception is
            ' rethrown to the caller.
            moClientInfo.LogSysEvent("Error in gsGetSectionHTML(MemberID):" & gsCStr(nMemberID) & vbCrLf & ex.Message)
            If rs IsNot Nothing Then rs.Close()
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns True when any cell of the member in rows up to and including nRow has sFind in its
    ''' ActionText. It returns False when nothing matches and also when the query or read fails,
    ''' since the error is only logged. The positions loop uses it to tell whether PriceS or
    ''' DiscountS appears above a row.
    ''' </summary>
    Private Function mbCheckDataCodeInDesign(ByRef oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal nMemberId As Integer, ByVal nRow As Integer, ByVal sFind As String) As Boolean
        Try
            Dim rs As dorrador.Sys.Data.Recordset
            Dim sWhere As String, sSql As String
            ' Row<=nRow takes every row from the top, so a field in the header row also counts.
            sWhere = "MemberID=" & gsCStr(nMemberId) & " AND Row<=" & gsCStr(nRow)
            sSql = "SELECT * FROM tdPrintFormsMemberContent " & _
                   " WHERE  " & _
                   "  " & sWhere & " " & _
                   "ORDER BY Col "
            rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql)
            While (rs.EOF = False)
                ' This is a substring match, so a longer code that contains sFind also returns
                ' True.
                If InStr(1, rs("ActionText").sValue, sFind, False) > 0 Then
                    mbCheckDataCodeInDesign = True
                    Exit While
                End If
                rs.MoveNext()
            End While
            rs.Close()
        Catch ex As Exception
            moClientInfo.LogSysEvent("Error in mbCheckDataCodeInDesign:" & vbCrLf & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sums the non-deleted positions from index 0 to lIndex. Ordinary and ticket positions add
    ''' PriceS, plus DiscountS when bWithDiscount is set, and discount positions add DiscountS
    ''' whatever the flag. For example, PriceS 100 with DiscountS -10 followed by a discount
    ''' position of -5 gives 85 at lIndex 1.
    ''' </summary>
    Private Function mcGetCarrier(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal lIndex As Integer, _
               Optional ByVal bWithDiscount As Boolean = True) As Decimal
        ' Callers pass lOrderPosCounter - 1, which is -1 for the first position; any negative
        ' index yields 0.
        If lIndex < 0 Then
            Return 0
        End If
        Dim x As Integer, cRet As Decimal, lPosType As Integer
        ' If the order type is neither sales nor purchase, the total stays 0.
        If Me.lOrderDataType = wfEnOderDataType.Sales Then
            For x = 0 To lIndex
                If oSalesOrder.Positions.oItem(x).oMember.lProp("PosDeleted", 0) = wfEnBoolean.wfFalse Then
                    lPosType = oSalesOrder.Positions.oItem(x).oMember.lProp("PosType", 0)
                    If lPosType = wfEnOrderPosTypes.OrderPos Or lPosType = wfEnOrderPosTypes.OrderPosOnTicket Then
                        cRet += oSalesOrder.Positions.oItem(x).oMember.cProp("PriceS", 0)

                        If bWithDiscount Then
                            cRet += oSalesOrder.Positions.oItem(x).oMember.cProp("DiscountS", 0)
                        End If

                    End If
                    If lPosType = wfEnOrderPosTypes.Discount Then
                        cRet += oSalesOrder.Positions.oItem(x).oMember.cProp("DiscountS", 0)
                    End If
                End If
            Next
        ElseIf Me.lOrderDataType = wfEnOderDataType.Purchase Then
            For x = 0 To lIndex
                If oPurchaseOrder.Positions.oItem(x).oMember.lProp("PosDeleted", 0) = wfEnBoolean.wfFalse Then
                    lPosType = oPurchaseOrder.Positions.oItem(x).oMember.lProp("PosType", 0)
                    If lPosType = wfEnOrderPosTypes.OrderPos Or lPosType = wfEnOrderPosTypes.OrderPosOnTicket Then
                        cRet += oPurchaseOrder.Positions.oItem(x).oMember.cProp("PriceS", 0)

                        If bWithDiscount Then
                            cRet += oPurchaseOrder.Positions.oItem(x).oMember.cProp("DiscountS", 0)
                        End If

                    End If
                    If lPosType = wfEnOrderPosTypes.Discount Then
                        cRet += oPurchaseOrder.Positions.oItem(x).oMember.cProp("DiscountS", 0)
                    End If
                End If
            Next
        End If

        Return cRet
    End Function


End Class
