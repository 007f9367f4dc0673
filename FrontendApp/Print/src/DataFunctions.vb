' Renders the sections of a print form as HTML tables and tracks page height so that page breaks
' fall between the rows of order positions. It also holds helpers for page-display rules, INSERT
' script generation and timed debug logging. gsGetSectionHTMLRs reads a member's design rows from
' tdPrintFormsMemberContent and renders each one through msGetHtmlRow. For detail sections it
' repeats those rows once for each record of moBodyRs. Instance fields carry the state between
' calls: the running page height, the page counter, the repeat and last-position flags, and the
' cached header HTML. mbInitGlobals is called whenever mbInitState is False, and moBodyRs is read
' right after that call, so it must exist by then.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.Recordset
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.Collection
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.BusinessTasks.Purchase.Orders
Imports dorrador.BusinessTasks.Reporting

Imports dorraDor.FrontendApp.AspTools
Imports dorraDor.FrontendApp.AspSalesTools
Imports dorraDor.FrontendApp.AspPurchaseTools
Imports wfPrintTools



Imports System.DateTime
Partial Public Class DataFunctions
    Public sOrderXML As String


#Region "Sales"
    Public oSalesOrder As SalesOrder
    Dim oSalesInfo As SalesOrderInfo
    Dim oSalesOrderTools As SalesOrderTools
    Dim oCurrSalesTax As SalesOrderTax
    Dim lCurrTax As Integer
    ''' <summary>
    ''' Number of body records. It is refreshed from moBodyRs.RecordCount when the preview cap
    ''' applies, and it is compared with the position counter to detect the last order position.
    ''' </summary>
    Dim lOrderPosCount As Integer
    ''' <summary>
    ''' gsGetSectionHTMLRs declares a local with the same name, so that method's position counting
    ''' does not change this field.
    ''' </summary>
    Dim lOrderPosCounter As Integer
    Dim oCurrOrderPos As DynamicObject
    Dim lOrderDataType As wfEnOderDataType
#End Region
#Region "Purchase"

    Public oPurchaseOrder As PurchaseOrder
    Dim oPurchaseInfo As PurchaseOrderInfo
    Dim oPurchaseOrderTools As PurchaseOrderTools
    Dim oCurrPurchaseTax As PurchaseOrderTax
#End Region


    Public gsDataSourceType As String
    Dim mbPositionsRunning As Boolean
    Dim moDataComponent As IRptInterface
    ''' <summary>
    ''' One record per order position. The details section renders its design rows once per record
    ''' and advances this recordset after each one.
    ''' </summary>
    Private moBodyRs As Recordset
    Private moHeaderRs As Recordset
    ''' <summary>
    ''' Used to look up FormID in tdCustomReports whenever the data source mode is not Reminder.
    ''' </summary>
    Public glReportID As Integer
    Private msRptGroupValue As String
    Private msReportParams As String
    Private msRptGroupName As String
    Private msCurrGroupType As String
    Dim sCurrencySign As String
    Public lOrderType As Integer
    Dim msCurrentDatabase As String
    Private msWebPageRoot As String

    Private mbDecodeSQL As Boolean


    Private moPdfObject As Sys.Print.PdfDocument.PDFDocument

    ''' <summary>
    ''' Elapsed time shown in debug rows. Those rows print its Seconds component, which restarts at
    ''' 0 every minute.
    ''' </summary>
    Dim ts As TimeSpan

    Dim dtDebugStartTime As DateTime

    Private msFormSTDFontSize As String
    Private msSTDCombTextFontSize As String
    Private mnSTDCombTextFontHeight As String
    Private mbUseAutoPB As Boolean
    Private mbPBBlockCalc As Boolean
    Private mbLastBlockFull As Boolean
    Private mnLastBlockActionSize As Double
    Private mbMinOneRow As Boolean
    Private mbTranslateText As Boolean
    Private mbPriceSFound As Boolean
    Private mbDiscountPrinted As Boolean

    Private mlLastPBType As Integer
    ''' <summary>
    ''' HTML of the details header row (design row 1), kept after it is rendered.
    ''' </summary>
    Private msPosTableHeader As String
    ''' <summary>
    ''' Complete HTML of the most recently rendered header section.
    ''' </summary>
    Private msPageHeader As String
    Private mbPageBreak As Boolean
    Private mbDecodeGlobalValues As Boolean
    ''' <summary>
    ''' Current page number. The details loop increments it at each page break it inserts, and
    ''' mbCheckSectionPageDisplay tests it against display rules.
    ''' </summary>
    Private mnPageCounter As Integer
    Private mnMaxPage As Integer

    Private cOrderPosPageSum As Decimal
    Private cCarrierLast As Decimal

    ''' <summary>
    ''' Running content height on the current page. Each row adds its offset through
    ''' mnAddToCurrPageHeight, and the details loop compares the total with msFormHeight minus the
    ''' footer height.
    ''' </summary>
    Private mnCurrPageSize As Double
    Private mnCurrFooterHeight As Double
    Private mnMaxTextLen As Integer
    Private mnMaxTextLenColWidth As Double
    ''' <summary>
    ''' Tallest field offset of the row just rendered. It is added to the page height after each row
    ''' and then reset to 0.
    ''' </summary>
    Private mdCalculatedMaxOffsetHeight As Double
    Private mnLastRowHeightAdd As Double
    Private msFormWidth As String
    Private msFormHeight As String
    Private msFormPageSizeParam As String
    Private mnMemberTypeID As Integer
    Private msFormID As String
    Private msPreview As String
    Private msCurrMemberID As String
    Private msFormFontFamily As String
    Private mlDataCodeCounter As Integer
    Private mnCurrPageRestHeight As Double
    Private mnCurrPageStartHeight As Double
    ''' <summary>
    ''' Set once the last design row of the last body record is reached; it decides whether the
    ''' header repeats after a break.
    ''' </summary>
    Private mbLastPosition As Boolean
    Private mbLastPosDesignRow As Boolean
    Private mbRepeatPosTableHeader As Boolean
    Private mbDisplayCarrier As Boolean
    Private mbIsLastPage As Boolean


    Private mbSendFieldEvents As Boolean
    Private mbSendDataCodeEvents As Boolean



    Private nCharWith As Double
    Private nCharRowHeight As Double
    Private mnToleranceFactor As Double
    Private mnBRToleranceFactor As Double
    Private Const mnOffset = 0
    Private mbDebug As Boolean
    Private mbCustomDebug As Boolean
    Private mbFooterPB As Boolean
    Private mbHeaderPB As Boolean
    Private mbReplaceCHR32 As Boolean
    Private mbHeightCalcWithTR As Boolean
    Private mnColWidthLastField As Double
    Private mbInitState As Boolean
    Private msPosDocumentHeight As String
    Private mbHeightCalcWithDiv As Boolean
    Private mbDisableDocumentHeight As Boolean
    Private mbUseAlternateDivCount As Boolean
    Private msTempText As String
    ''' <summary>
    ''' While set, the render loops do not move to the next design row, so the same row is rendered
    ''' again. Each pass clears the flag afterwards.
    ''' </summary>
    Private mbRepeatLastDesignRow As Boolean

    Private mbInRepeatLastDesignRow As Boolean
    Private mlCurrCol As Integer
    Private mlCurrRow As Integer
    Private msMemberIDbeforePB As String

    Dim moColFunctionValues As New Collection

    ''' <summary>
    ''' VB array bounds are inclusive, so each array is 101 by 101.
    ''' </summary>
    Dim asLastRowFields(100, 100) As String
    Dim asLastRowFields2(100, 100) As String
    ''' <summary>
    ''' Body row limit. Above it, preview mode deletes surplus records before rendering.
    ''' </summary>
    Private mlMaxRsPreviewRows As Integer = 80
    Private mlPrintToPage As Integer

    Private mbMakeEmptyHTML As Boolean

    Private mbCalculateBarcodes As Boolean
    Private mbCalculateTextImages As Boolean
    Private mbBrowserHeightCalc As Boolean
    Private mbPdfHeightCalc As Boolean
    Private mbCalcUserText As Boolean
    Private mbForceIE6PB As Boolean
    ''' <summary>
    ''' Forces a page break at the next details row whatever the height; it is cleared as soon as it
    ''' is used.
    ''' </summary>
    Private mbReportDataCodePB As Boolean
    ''' <summary>
    ''' Added to the carried-over height when a break is placed before a details row.
    ''' </summary>
    Private mdFirstPageStartHeight As Double = 0

    Private mlLittleCharTolerance As Integer = 10

    Private mdMinRowHeight As Double = 0.03

    Private mdCustomMaxTextFieldHeight As Double = 0

    Private mlCurrFormID As Integer = 0
    Private mbIsPreview As Boolean = False

    Private mlDesignRowRepeatCounter As Integer = 0

    Private mbRepeatLastHeaderDesignRow As Boolean = False

    Public bMakePreviewPBButtons As Boolean
    Public bEditMode As Boolean

    ''' <summary>
    ''' Set when the instance is created; mLogTime measures elapsed time from here.
    ''' </summary>
    Private mdtLogStart As DateTime = System.DateTime.Now
    Private mtsLog As TimeSpan

    Private oPrintTools As DHTMLEditTools

    ''' <summary>
    ''' Writes sVal to the system event log, with the time since the instance was created, but only
    ''' when mbDebug is on.
    ''' </summary>
    Public Sub mLogTime(ByVal sVal As String)

        If mbDebug = True Then

            ' Whole seconds come from the total elapsed time and milliseconds from the
            ' component. A span of 75.2 s prints as 75,200s.
            mtsLog = System.DateTime.Now.Subtract(mdtLogStart)

            moClientInfo.LogSysEvent(sVal & "::Timer=" & gsCStr(CLng(Math.Floor(mtsLog.TotalSeconds)) & "," & mtsLog.Milliseconds & "s"))

        End If

    End Sub

    ''' <summary>
    ''' Shared wrapper so that numeric strings such as msFormHeight are parsed by Sys.Tools Val.
    ''' </summary>
    Public Shared Function myVal(ByVal sVal As String) As Double

        Return Sys.Tools.DataTypeFunctions.Val(sVal)

    End Function

    ''' <summary>
    ''' Decides whether a section shows on page mnPageCounter. The rule comes from sDisplayParams
    ''' or, when that is empty, from tdPrintFormsSettings for this form and member. An empty rule
    ''' shows on every page. "&gt;n" shows on pages after n and "&lt;n" on pages before n. With
    ''' "&gt;2", page 3 returns True and page 2 returns False.
    ''' </summary>
    Function mbCheckSectionPageDisplay(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal nMemberId As Integer, ByVal sFormID As String, Optional ByVal sDisplayParams As String = "") As Boolean
        Dim nPos As Integer
        Dim nPos2 As Integer
        Dim bRetVal As Boolean
        Dim sValue As String
        Dim nPageUsed As Integer
        If sDisplayParams = "" Then
            sValue = DataMethods.gsGetDBValue(oClientInfo, "PageDisplayParams", "tdPrintFormsSettings", " FormID= " & glCInt(sFormID) & " AND MemberID=" & glCInt(nMemberId), "", wfEnumDataSources.eDSDBServer)
        Else
            sValue = sDisplayParams
        End If
        If sValue = "" Then
            bRetVal = True
        Else
            nPos = InStr(1, sValue, ">", True)
            If nPos > 0 And mnPageCounter > glCInt(Mid(sValue, nPos + 1)) Then
                bRetVal = True
            Else
                nPos2 = InStr(1, sValue, "<", True)
                If nPos2 > 0 And mnPageCounter < glCInt(Mid(sValue, nPos2 + 1)) Then
                    bRetVal = True
                Else
                    ' If a sign was present but its test failed, this branch is skipped and the
                    ' result stays False.
                    If nPos = 0 And nPos2 = 0 Then
                        If sValue = "" Then
                            bRetVal = True
                        Else
                            Dim nNum As Integer
                            ' A rule with neither sign matches when the page number's text occurs
                            ' in it and the number starting at that point equals the page. For
                            ' rule "13" on page 1, "1" is found at position 1 but the number read
                            ' there is 13, so the result is False; on page 13 it is True.
                            nNum = InStr(1, sValue, gsCStr(mnPageCounter), True)
                            If nNum > 0 Then
                                If glCInt(Mid(sValue, nNum)) = mnPageCounter Then
                                    bRetVal = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Return bRetVal
    End Function

    ''' <summary>
    ''' Ignores its arguments and returns True for every form and page.
    ''' </summary>
    Function mbCheckFormPageDisplay(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sFormID As String, Optional ByVal sDisplayParams As String = "") As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Builds one section's HTML table from its design rows. It accumulates the page height row by
    ''' row and, for detail sections, inserts page breaks between position rows. It returns the
    ''' table markup and caches header HTML for later use.
    ''' </summary>
    Function gsGetSectionHTMLRs(ByVal oClientInfo As ClientInfo, ByVal nMemberId As Integer, ByVal sFormID As String, ByVal sPreview As String) As String

        Dim rsTemp As Recordset = Nothing

        Try


            Dim sHTMLBody As String = ""
            Dim sGetValueRow As String
            Dim oFastString As New FastString
            Dim lMemberType As Integer
            Dim bHeaderRowInserted As Boolean
            Dim nRowCount As Integer
            Dim dOldRowFieldHeight As Double
            Dim dOldPos As Double
            Dim sSQL As String
            Dim sWhere As String
            Dim lRow As Integer
            Dim lOrderPosCounter As Integer

            ' Outside Reminder mode the caller's sFormID is replaced by the form linked to
            ' glReportID.
            If glDataSourceMode <> wfDesignModeEnum.Reminder Then
                sFormID = gsCStr(glGetDBValue(oClientInfo, "FormID", "tdCustomReports", "ReportID=" & gsCStr(glReportID), 1, wfEnumDataSources.eDSDBServer))
            End If

            If mbInitState = False Then

                mbInitGlobals(oClientInfo, nMemberId, sFormID, sPreview)

            End If

            lMemberType = glCInt(gsGetDBValueCache(oClientInfo, "MemberTypeID", "tdPrintFormMembers", "MemberID=" & gsCStr(nMemberId), "", wfEnumDataSources.eDSDBServer))

            mnMemberTypeID = lMemberType
            msCurrMemberID = gsCStr(nMemberId)

            ' When the body has too many rows, preview mode first deletes the surplus. In every
            ' case the cursor then walks from the first record back to its saved AbsolutePosition,
            ' and lOrderPosCount is refreshed.
            If moBodyRs.RecordCount > mlMaxRsPreviewRows Then
                Dim lTempPos As Integer = moBodyRs.AbsolutePosition
                If sPreview = "True" Then
                    moBodyRs.MoveFirst()
                    Do Until moBodyRs.EOF

                        lRow += 1
                        ' Earlier rows are passed over unchanged. From the limit on, each step
                        ' moves forward and deletes the record it lands on.
                        If lRow < mlMaxRsPreviewRows Then
                            moBodyRs.MoveNext()
                        Else
                            moBodyRs.MoveNext()
                            If moBodyRs.EOF = False Then
                                moBodyRs.Delete()
                            End If
                        End If

                    Loop
                End If
                moBodyRs.MoveFirst()
                lRow = 0
                Do Until moBodyRs.EOF
                    If lRow < lTempPos Then
                        moBodyRs.MoveNext()
                    Else
                        Exit Do
                    End If

                    lRow += 1
                Loop
                lOrderPosCount = moBodyRs.RecordCount
            End If

            lOrderPosCounter = 0

            mbPageBreak = False


            sWhere = "MemberID=" & gsCStr(nMemberId)


            ' One result row per distinct design row number, in ascending order, which sets the
            ' order in which rows are rendered.
            sSQL = "SELECT Row FROM tdPrintFormsMemberContent " & _
                    " WHERE " & sWhere & _
                    " GROUP BY Row  ORDER BY Row "

            rsTemp = grsGetDBRecordsetDirect(oClientInfo, sSQL)


            oFastString.bAppend(StringFunctions.vbCrLf & "<TABLE " & msFormFontFamily & " 1border height='100%' width='100%' CELLSPACING='0' CELLPADDING='0' " & msFormSTDFontSize & ">" & StringFunctions.vbCrLf)

            Select Case lMemberType

                Case wfEnumFormMemberTypes.eMTFormDetails

                    ' Design row 1 is the column header. It is emitted once and stored, and rsTemp
                    ' steps past the first returned row so the loop below renders only position
                    ' rows; this relies on row 1 sorting first.
                    sHTMLBody = msGetHtmlRow(oClientInfo, nMemberId, 1)
                    oFastString.bAppend(sHTMLBody & StringFunctions.vbCrLf)

                    msPosTableHeader = sHTMLBody

                    rsTemp.MoveNext()

                    bHeaderRowInserted = True

                    mbDisplayCarrier = True

                    Debug.Print("lOrderPosCount=moBodyRs.RecordCount :" & lOrderPosCount)

                    Do Until moBodyRs.EOF

                        lOrderPosCounter = lOrderPosCounter + 1

                        nRowCount = 0

                        Do Until rsTemp.EOF

                            nRowCount += 1

                            ' The header row is excluded from the count. With 4 design rows, the
                            ' position rows are counted 1 to 3, and the third (RecordCount - 1 =
                            ' 3) is flagged as last.
                            mbLastPosDesignRow = (nRowCount = rsTemp.RecordCount - 1)

                            If lOrderPosCounter = lOrderPosCount And mbLastPosDesignRow = True Then
                                mbLastPosition = True
                            End If

                            mbDisplayCarrier = False

                            bHeaderRowInserted = True

                            mbRepeatPosTableHeader = False

                            sHTMLBody = ""

                            ' Height before this row, used to carry the row's own height over to a
                            ' new page.
                            dOldRowFieldHeight = mnCurrPageSize

                            sHTMLBody += StringFunctions.vbCrLf & msGetHtmlRow(oClientInfo, nMemberId, rsTemp.Fields("Row").lValue)

                            If mbDebug Then

                                ts = Now.Subtract(dtDebugStartTime)
                                sHTMLBody += "<TR height=0><TD height=0 style='font-size:6pt' colspan=10><b> Höhe bisher:" & _
                                            gsFormatNumber(mnCurrPageSize, 2) & " / MaxFeld-Offset:" & gsFormatNumber(mdCalculatedMaxOffsetHeight, 2) & " / Max-Col-width:" & gsFormatNumber(mnMaxTextLenColWidth, 2) & " / Char-width:" & gsCStr(nCharWith) & _
                                            " / Carrier, CurrOrderSum:" & gsFormatNumber(cCarrierLast, 2) & "," & gsFormatNumber(gcCCur(cOrderPosPageSum), 2) & " / Timer:" & gsCStr(ts.Seconds & "," & ts.Milliseconds & "s") & "</b></TD><TR>"

                            End If

                            mnAddToCurrPageHeight(gsCStr(mdCalculatedMaxOffsetHeight), True)
                            mdCalculatedMaxOffsetHeight = 0
                            mnMaxTextLen = 0

                            dOldPos = mnCurrPageSize

                            ' A break happens when one was forced, when mbCheckPageBreak reports
                            ' overflow, or when a design row asked to be repeated.
                            If mbReportDataCodePB Or mbCheckPageBreak(sFormID, lMemberType) = True Or mbRepeatLastDesignRow Then

                                mbReportDataCodePB = False

                                ' The header repeats on the new page unless this is the last
                                ' design row of the last position.
                                mbRepeatPosTableHeader = (Not mbLastPosition) Or ((Not mbLastPosDesignRow) And mbLastPosition)

                                'PageBreak verlängern wenn zu viel Rest

                                If mbRepeatLastDesignRow = False And ((Not mbLastPosition) Or dOldPos >= myVal(msFormHeight) - mnGetCurrFooterHeight(sFormID)) Then

                                    mbRepeatPosTableHeader = True

                                    If mbDebug Then sHTMLBody = "<TR height=0><TD height=0 style='font-size:6pt' colspan=8><b>PB >before< next pos</b></TD><TR>" & sHTMLBody

                                    mbDisplayCarrier = True

                                    sHTMLBody = msGetPageBreak(oClientInfo, nMemberId, sFormID, sPreview) & sHTMLBody

                                    mnPageCounter += 1

                                    mnCurrPageSize = dOldPos - dOldRowFieldHeight + mnGetPageStartHeight(sFormID, True) + mdFirstPageStartHeight

                                Else
                                    ' Break after the row: the row stays on the current page, and
                                    ' the new page starts at a fixed height of 2.
                                    If mbDebug Then sHTMLBody = "<TR height=0><TD height=0 style='font-size:6pt' colspan=8><b>PB >after< next pos</b></TD><TR>" & sHTMLBody

                                    If mbRepeatLastDesignRow Then
                                        mbRepeatPosTableHeader = True
                                    End If

                                    sHTMLBody = sHTMLBody + msGetPageBreak(oClientInfo, nMemberId, sFormID, sPreview)


                                    mnPageCounter += 1
                                    mnCurrPageSize = 2

                                End If

                            Else
                                mbDisplayCarrier = False
                            End If

                            oFastString.bAppend(StringFunctions.vbCrLf & sHTMLBody & StringFunctions.vbCrLf)

                            ' Without a repeat request the loop advances; otherwise the same
                            ' design row is rendered again on the next pass.
                            If mbRepeatLastDesignRow = False Then

                                rsTemp.MoveNext()

                            End If

                            mbRepeatLastDesignRow = False

                        Loop

                        mbLastPosDesignRow = False

                        ' Rewinds to the first position row, skipping the header row again, so
                        ' that the next body record reuses the same layout.
                        rsTemp.MoveFirst()
                        rsTemp.MoveNext()

                        nRowCount = 0

                        ' Advances only while mbCheckRsEof reports that records remain, so the
                        ' outer loop ends at EOF.
                        If mbCheckRsEof(moBodyRs) = False Then
                            moBodyRs.MoveNext()
                        End If

                    Loop

                ' Design sections render their rows straight through, with no height or page-break
                ' bookkeeping. rsTemp is closed and set to Nothing here, so the Finally block does
                ' not close it a second time.
                Case wfEnumFormMemberTypes.eMTFormDesign

                    Do Until rsTemp.EOF

                        oFastString.bAppend(StringFunctions.vbCrLf & msGetHtmlRow(oClientInfo, nMemberId, rsTemp.Fields("Row").lValue) & StringFunctions.vbCrLf)

                        rsTemp.MoveNext()

                    Loop
                    rsTemp.Close()
                    rsTemp = Nothing

                Case Else

                    Do Until rsTemp.EOF

                        sGetValueRow = msGetHtmlRow(oClientInfo, nMemberId, rsTemp.Fields("Row").lValue)

                        ' A row containing HEIGHT:MAX is replaced entirely. The markup closes the
                        ' current table, adds a filler row of 100% height and reopens a table, so
                        ' the rows after it sit at the bottom of the section.
                        If InStr(1, sGetValueRow, "HEIGHT:MAX", False) > 0 Then
                            sGetValueRow = "</Table></td></tr><TR height=100%><TD width='*'>&nbsp;</TD></TR><tr><td><Table height='100%' width='100%' CELLSPACING='0' CELLPADDING='0' " & msFormSTDFontSize & ">"
                        End If

                        If mbDebug Then
                            ts = Now.Subtract(dtDebugStartTime)
                            sGetValueRow += "<TR height=0><TD height=0 style='font-size:6pt' colspan=10><b> Höhe bisher:" & _
                                        gsFormatNumber(mnCurrPageSize, 2) & " / MaxFeld-Offset:" & gsFormatNumber(mdCalculatedMaxOffsetHeight, 2) & " / Max-Col-width:" & gsFormatNumber(mnMaxTextLenColWidth, 2) & " / Char-width:" & gsCStr(nCharWith) & _
                                        " / Carrier, CurrOrderSum:" & gsFormatNumber(cCarrierLast, 2) & "," & gsFormatNumber(gcCCur(cOrderPosPageSum), 2) & _
                                        " / Timer:" & gsCStr(ts.Seconds & "," & ts.Milliseconds & "s") & "</b></TD><TR>"
                        End If
                        ' Other sections also add each row's height, so later sections on the same
                        ' page start from the correct running total.
                        mnAddToCurrPageHeight(gsCStr(mdCalculatedMaxOffsetHeight), True)
                        mdCalculatedMaxOffsetHeight = 0
                        mnMaxTextLen = 0

                        oFastString.bAppend(StringFunctions.vbCrLf & sGetValueRow & StringFunctions.vbCrLf)

                        If mbRepeatLastDesignRow = False Then
                            rsTemp.MoveNext()
                        End If

                        mbRepeatLastDesignRow = False


                    Loop


                    rsTemp.Close()
                    rsTemp = Nothing

            End Select


            oFastString.bAppend("</TABLE>")

            sGetValueRow = ""

            ' Header sections are cached as complete HTML in msPageHeader.
            If lMemberType = wfEnumFormMemberTypes.eMTFormHeader Then
                msPageHeader = oFastString.sString
            End If

            gsGetSectionHTMLRs = oFastString.sString
            oFastString.bClear()

        Catch objErr As Exception
            ' The error is logged with the method name and then rethrown, so callers still receive
            ' it.
            oClientInfo.LogSysEvent("Error in gsGetSectionHTMLRs:" & vbCrLf & objErr.Message)
            Throw objErr
        Finally
            If rsTemp IsNot Nothing Then rsTemp.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns one INSERT statement per row of sTableName (optionally filtered by sClause),
    ''' separated by CrLf. The column list comes from the recordset's field names. An empty result
    ''' returns an empty string.
    ''' </summary>
    Public Shared Function gsCreateInsertFromDB(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sTableName As String, ByVal sClause As String, ByVal chkNullToString As Boolean, ByVal chkWithDBName As Boolean) As String

        Try

            Dim s As Integer
            Dim rs As Recordset
            Dim sFields As String = ""
            Dim sRetVal As String = ""
            Dim Sql As String
            Dim sValues As String

            Sql = "Select * from " & sTableName & _
                    IIf(sClause <> "", " WHERE " & sClause, "")

            rs = grsGetDBRecordsetDirect(oClientInfo, Sql)


            ' s still holds 0 at this point, so the first name is added without a comma and the
            ' loop adds the rest with commas.
            sFields = sFields & rs.Fields(s).Name
            For s = 1 To rs.Fields.Count() - 1
                sFields = sFields & "," & rs.Fields(s).Name
            Next s

            Do Until rs.EOF
                sValues = ""
                For s = 0 To rs.Fields.Count() - 1
                    ' Text and date values are quoted through gsStr2Sql. A null text or date
                    ' becomes '' when chkNullToString is set and NULL otherwise; nulls of other
                    ' types always become NULL.
                    If rs.Fields(s).Type = wfEnumDataTypes.eDTText Or rs.Fields(s).Type = wfEnumDataTypes.eDTDate Then
                        If mbCheckISNull(rs.Fields(s)) = True Then
                            sValues = sValues & IIf(Len(sValues) > 0, ",", "") & IIf(chkNullToString = True, "''", "NULL")
                        Else
                            sValues = sValues & IIf(Len(sValues) > 0, ",", "") & DataTools.gsStr2Sql(rs.Fields(s).sValue)
                        End If
                    Else
                        If mbCheckISNull(rs.Fields(s)) = True Then
                            sValues = sValues & IIf(Len(sValues) > 0, ",", "") & "NULL"
                        Else
                            sValues = sValues & IIf(Len(sValues) > 0, ",", "") & gsCStr(rs.Fields(s).Value)
                        End If

                    End If

                Next s

                ' Example: columns ID and Name with values 5 and a text value give "INSERT T
                ' (ID,Name) VALUES ( 5,<quoted text> )".
                sValues = "INSERT " & sTableName & " (" & sFields & ") VALUES ( " & sValues & " )"
                sRetVal = sRetVal & sValues & vbCrLf
                rs.MoveNext()

            Loop

            rs.Close()
            Return sRetVal
        Catch objErr As Exception
            oClientInfo.LogSysEvent("Error in gsCreateInsertFromDB:" & vbCrLf & objErr.Message)
            Throw objErr
        End Try

    End Function

    ''' <summary>
    ''' True when the field's value is a database null.
    ''' </summary>
    Private Shared Function mbCheckISNull(ByRef oField As Sys.Data.Field) As Boolean

        Return Sys.Tools.DataTypeFunctions.IsDBNull(oField.Value)

    End Function

    ''' <summary>
    ''' Forwards to the five-argument overload with False as the last argument.
    ''' </summary>
    Public Function gbInit(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sDataSourceType As String, ByVal lDataSourceID As Integer, Optional ByVal oColParams As Sys.Tools.Collection = Nothing) As Boolean

        Return gbInit(oClientInfo, sDataSourceType, lDataSourceID, oColParams, False)

    End Function
End Class
