' Turns one print-layout data code into the text or HTML fragment that is placed into a printed
' form, and compiles only when Win32 is not defined. The format number is first split off the end
' of the code. Registered handlers then get a before-event in which they can supply the text.
' Otherwise the upper-cased code is dispatched by data source mode: mode 0 reads the current order
' (oDynOrderMember) and its current position (oCurrOrderPos), while the reporting modes read the
' body recordset. Many branches change shared class state, such as the position counter, page
' counter, pending page-break text and repeat-row flags, so results depend on the order in which
' the layout decodes codes. In Order mode an after-event may rewrite the final text, and any
' exception is logged and yields an empty string.
#If Not Win32 Then
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums
Imports dorrador.FrontendApp.AspPurchaseTools.PurchaseOrderInfo
Imports dorrador.FrontendApp.AspSalesTools.SalesOrderInfo
Imports dorrador.FrontendSystem.AspReporting.MainReporting
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.ClientValues
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Document.DocDocumentsT
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Main.GeneralProperties
Imports dorrador.Sys.Main.SysEvents
Imports dorrador.Sys.Main.Tax
Imports dorrador.Sys.Main.User
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Xml.XmlFunctions

Partial Public Class DataFunctions

    ''' <summary>
    ''' Takes the raw code from the layout, for example "PRICE,6" or "REGROUP,Customer,desc", and
    ''' returns the text to print or an empty string. Because sDataCode is ByRef, the caller sees it
    ''' without its trailing format part after the call, and in the reporting Case Else path also
    ''' upper-cased. The method reads and writes many shared fields, so the result for one code can
    ''' depend on which codes were decoded before it.
    ''' </summary>
    Function msGetDataCodeData(ByRef sDataCode As String) As String
        ' Numeric format argument taken from the code; it stays 0 when the code contains no comma.
        ' Branches use it as a format selector, a zero-padding width, a sublayout member ID or a
        ' parameter index.
        Dim lFormat As Integer
        Dim vaDataCode() As String
        Dim cTotal As Decimal
        Dim lTaxKey As Integer
        Dim n As Integer
        Dim lTourID, lProjectID As Integer
        Dim dtDeliveryWeek As Date
        Dim oEventArgs As Sys.Tools.Collection
        Dim sCustomData As String

        ' Default result; any code that no branch matches returns this empty string.
        msGetDataCodeData = ""

        Try

            ' A code without commas gives a one-element array (UBound 0), so the format parsing
            ' below is skipped and sDataCode stays as passed.
            vaDataCode = Split(sDataCode, ",")

            If UBound(vaDataCode) > 0 Then
                ' REGROUP keeps an optional third element that the reporting branch passes on to
                ' gbReGroupRs. Its format is therefore taken from the second element, and the code
                ' is cut to the bare word, while vaDataCode still holds all the parts.
                If UCase(vaDataCode(0)) = "REGROUP" Then
                    lFormat = glCInt(vaDataCode(1))
                    sDataCode = vaDataCode(0)
                Else
                    ' Every other code treats its last comma element as the format.
                    Dim sFormat As String = vaDataCode(UBound(vaDataCode))
                    lFormat = glCInt(sFormat)
                    ' Removes the comma and the format text from the end. Example: "POSTEXT,12"
                    ' has length 10 and the format "12" has length 2, so Left keeps 10 - 1 - 2 = 7
                    ' characters, "POSTEXT". For "REPORTPARAM,Customer" the code becomes
                    ' "REPORTPARAM", which is why those branches read the name from vaDataCode(1)
                    ' rather than from lFormat.
                    sDataCode = Left(sDataCode, Len(sDataCode) - 1 - Len(sFormat))
                End If
            End If

            ' One buffer serves every event call of this invocation. Handlers receive it inside
            ' the argument collection, and the text they leave in it is read back through sString.
            Dim oCustomdataCodeText As New FastString

            'ProcessDataCode Event
            'objectname, eventname, key, param, cancel
            sCustomData = ""
            ' Before-event for order printing, run only when mbSendDataCodeEvents is set. Handlers
            ' get the order, its current position, the body recordset, the stripped code and the
            ' format, and can supply the text themselves.
            If mbSendDataCodeEvents And glDataSourceMode = wfDesignModeEnum.Order Then
                oEventArgs = New Sys.Tools.Collection
                oEventArgs.Add(lOrderDataType, "lOrderDataType")
                ' For sales orders only the sales keys are filled. A purchase order is added under
                ' both the sales and the purchase keys, so a handler reading "SalesOrder" or
                ' "SalesOrderPos" receives the purchase objects too.
                If lOrderDataType = wfEnOderDataType.Sales Then
                    oEventArgs.Add(oSalesOrder, "SalesOrder")
                    ' Positions is indexed with the shared lOrderPosCounter, so handlers see the
                    ' same position that the move codes last selected.
                    oEventArgs.Add(oSalesOrder.Positions(lOrderPosCounter), "SalesOrderPos")
                ElseIf lOrderDataType = wfEnOderDataType.Purchase Then
                    oEventArgs.Add(oPurchaseOrder, "SalesOrder")
                    oEventArgs.Add(oPurchaseOrder.Positions(lOrderPosCounter), "SalesOrderPos")
                    oEventArgs.Add(oPurchaseOrder, "PurchaseOrder")
                    oEventArgs.Add(oPurchaseOrder.Positions(lOrderPosCounter), "PurchaseOrderPos")
                End If
                oEventArgs.Add(moBodyRs, "BodyRecordset")
                oEventArgs.Add(sDataCode, "DataCode")
                oEventArgs.Add(lFormat, "Format")
                ' Cleared before it is handed over, so a handler starts from empty text and text
                ' left from an earlier call is not taken for a handler result.
                oCustomdataCodeText.bClear()
                oEventArgs.Add(oCustomdataCodeText, "fsCustomDataCodeText") 'must be FS (reference)
                gbRaiseBeforeEventObject(moClientInfo, "wfSysPrintVarTools.DataFunctions", "DecodeDataCode", "", oEventArgs, sCustomData)
                oEventArgs = Nothing
                msGetDataCodeData = oCustomdataCodeText.sString
                oCustomdataCodeText.bClear()
                ' A non-empty handler result replaces the built-in decoding entirely. The early
                ' Return also skips the after-event at the end of the method.
                If msGetDataCodeData <> "" Then
                    Return msGetDataCodeData
                End If
            End If

            ' Before-event for reports and data views. No order objects are passed, but handlers
            ' can set CustomMaxTextFieldHeight, which is seeded with 0. Query mode is handled by
            ' the reporting Select below but is not part of this condition.
            If mbSendDataCodeEvents And (glDataSourceMode = wfDesignModeEnum.Report Or glDataSourceMode = wfDesignModeEnum.DataView) Then
                oEventArgs = New Sys.Tools.Collection
                oEventArgs.Add(lOrderDataType, "lOrderDataType")
                oEventArgs.Add(moBodyRs, "BodyRecordset")
                oEventArgs.Add(sDataCode, "DataCode")
                oEventArgs.Add(lFormat, "Format")
                oEventArgs.Add(lFormat, "FormatNumber")
                oEventArgs.Add(0, "CustomMaxTextFieldHeight")
                oCustomdataCodeText.bClear()
                oEventArgs.Add(oCustomdataCodeText, "fsCustomDataCodeText") 'must be FS (reference)
                gbRaiseBeforeEventObject(moClientInfo, "wfSysPrintVarTools.DataFunctions", "DecodeDataCode", "", oEventArgs, sCustomData)
                msGetDataCodeData = oCustomdataCodeText.sString
                ' The height is read back whether or not a handler supplied text. So every
                ' decoding in these modes overwrites mdCustomMaxTextFieldHeight, with 0 when no
                ' handler changed the entry.
                mdCustomMaxTextFieldHeight = gcCCur(oEventArgs("CustomMaxTextFieldHeight"))
                oEventArgs = Nothing
                oCustomdataCodeText.bClear()
                If msGetDataCodeData <> "" Then
                    Return msGetDataCodeData
                End If
            End If


            ' Reminder before-event with the same contract as the reporting one. The header
            ' recordset is added so handlers can read header fields as well as body rows.
            If mbSendDataCodeEvents And (glDataSourceMode = wfDesignModeEnum.Reminder) Then
                oEventArgs = New Sys.Tools.Collection
                oEventArgs.Add(lOrderDataType, "lOrderDataType")
                oEventArgs.Add(moBodyRs, "BodyRecordset")
                oEventArgs.Add(moHeaderRs, "HeaderRecordset")
                oEventArgs.Add(sDataCode, "DataCode")
                oEventArgs.Add(lFormat, "Format")
                oEventArgs.Add(lFormat, "FormatNumber")
                oEventArgs.Add(0, "CustomMaxTextFieldHeight")
                oCustomdataCodeText.bClear()
                oEventArgs.Add(oCustomdataCodeText, "fsCustomDataCodeText")    'must be FS (reference)
                gbRaiseBeforeEventObject(moClientInfo, "wfSysPrintVarTools.DataFunctions", "DecodeDataCode", "", oEventArgs, sCustomData)
                msGetDataCodeData = oCustomdataCodeText.sString
                mdCustomMaxTextFieldHeight = gcCCur(oEventArgs("CustomMaxTextFieldHeight"))
                oEventArgs = Nothing
                oCustomdataCodeText.bClear()
                If msGetDataCodeData <> "" Then
                    Return msGetDataCodeData
                End If
            End If

            ' Collects the image URL for the document codes.
            Dim sHref As String = ""

            Dim sString As String = "", sFooterText As String = "", sAddressLine As String = ""
            Dim sHeaderText As String = "", sCarrierTotal As String = "", sPBHeaderText As String = ""
            Dim sLanguage As String = ""
            Dim sSerialNumbers As String = ""
            Dim sUserDesc As String = ""
            Dim sDeliveryDateText As String = ""
            Dim sNewRptGroupValue As String = "", sNewPageData As String = ""
            ' Untyped holder for recordset values in the reporting branch. It stays Nothing when
            ' no field matches, and gsCStr converts it for output.
            Dim oValue
            Dim sTempString As String, lTempReportID As Integer
            Dim lNewTaxKey, ln As Integer

            ' Dispatch by data source mode. Mode 0 decodes against the order objects; the report,
            ' data-view and query modes decode against moBodyRs. Any other mode matches no case,
            ' so the result stays empty apart from what the after-event adds.
            Select Case glDataSourceMode
                '########################################################################
                'DesignMode
                '########################################################################
                Case 0
                    ' Matching is case-insensitive, but sDataCode itself keeps its written case
                    ' here. That matters for the Case Else property lookup and its Name1/Name2
                    ' comparison.
                    Select Case UCase(sDataCode)
                        Case "PRINTINFOTEXT"
                            ' Client value set for the current print variant; an empty value
                            ' leaves the result empty.
                            Dim sPrintInfoText As String = gsCStr(gvntGetClientValue(moClientInfo, "PrintVariants_PrintInfoText"))
                            If sPrintInfoText <> "" Then
                                msGetDataCodeData = sPrintInfoText
                            End If
                        ' Moves to the next position and skips positions whose PosDeleted flag is
                        ' set. Indices run from 0 to lOrderPosCount - 1. The code prints nothing;
                        ' it only changes the shared state that later position codes read through
                        ' oCurrOrderPos.
                        Case "MOVENEXT" 'Position
                            Dim lPosCount As Integer
                            lPosCount = lOrderPosCount - 1
                            If lOrderPosCounter < lPosCount Then
                                lOrderPosCounter = lOrderPosCounter + 1
                                If lOrderDataType = wfEnOderDataType.Sales Then
                                    oCurrOrderPos = oSalesOrder.Positions(lOrderPosCounter).oMember
                                Else
                                    oCurrOrderPos = oPurchaseOrder.Positions(lOrderPosCounter).oMember
                                End If

                                ' The skip loop is entered when the new position is deleted or has
                                ' PosType 6. It then steps forward until a position with
                                ' PosDeleted 0 or the last index is reached. Example with 5
                                ' positions, counter at 1, position 2 deleted and position 3 not:
                                ' the counter moves to 2, then the loop moves it to 3 and stops.
                                If oCurrOrderPos.lProp("PosDeleted") <> 0 Or oCurrOrderPos.lProp("PosType") = 6 Then
                                    Do Until oCurrOrderPos.lProp("PosDeleted") = 0 Or lOrderPosCounter >= lOrderPosCount - 1
                                        ' This guard keeps the counter from passing the last
                                        ' index. When the counter is already there, the same
                                        ' position is reloaded and the Until condition ends the
                                        ' loop.
                                        If lOrderPosCounter < lOrderPosCount - 1 Then
                                            lOrderPosCounter = lOrderPosCounter + 1
                                        End If
                                        If lOrderDataType = wfEnOderDataType.Sales Then
                                            oCurrOrderPos = oSalesOrder.Positions(lOrderPosCounter).oMember
                                        Else
                                            oCurrOrderPos = oPurchaseOrder.Positions(lOrderPosCounter).oMember
                                        End If
                                    Loop
                                End If
                            ElseIf lOrderPosCounter = lPosCount Then
                                ' Decoding MOVENEXT at the last position ends the position run.
                                ' From then on Case Else reads fields from the order header
                                ' instead of the position.
                                mbPositionsRunning = False
                            End If

                        ' Jumps straight to the last position without skipping deleted ones. When
                        ' already at the last position it ends the position run, the same as
                        ' MOVENEXT.
                        Case "MOVELAST" 'Position
                            Dim lPosCount As Integer
                            lPosCount = lOrderPosCount - 1
                            If lOrderPosCounter < lPosCount Then
                                lOrderPosCounter = lPosCount
                                If lOrderDataType = wfEnOderDataType.Sales Then
                                    oCurrOrderPos = oSalesOrder.Positions(lOrderPosCounter).oMember
                                Else
                                    oCurrOrderPos = oPurchaseOrder.Positions(lOrderPosCounter).oMember
                                End If
                            ElseIf lOrderPosCounter = lPosCount Then
                                mbPositionsRunning = False
                            End If
                        ' Resets to position 0 and reloads oCurrOrderPos. It neither skips deleted
                        ' positions nor sets mbPositionsRunning, so a run that MOVENEXT ended
                        ' stays ended within this method.
                        Case "MOVEFIRST" 'Position
                            Dim lPosCount As Integer
                            lPosCount = lOrderPosCount - 1
                            lOrderPosCounter = 0
                            If lOrderDataType = wfEnOderDataType.Sales Then
                                oCurrOrderPos = oSalesOrder.Positions(lOrderPosCounter).oMember
                            Else
                                oCurrOrderPos = oPurchaseOrder.Positions(lOrderPosCounter).oMember
                            End If
                        ' Moves back only while the counter is above index 0, and then
                        ' skips backwards past deleted positions. It stops at index 0 even if that
                        ' position is deleted. At index 0 nothing happens.
                        Case "MOVEPREVIOUS" 'Position
                            Dim lPosCount As Integer
                            lPosCount = lOrderPosCount - 1
                            If lOrderPosCounter > 0 Then
                                lOrderPosCounter = lOrderPosCounter - 1
                                If lOrderDataType = wfEnOderDataType.Sales Then
                                    oCurrOrderPos = oSalesOrder.Positions(lOrderPosCounter).oMember
                                Else
                                    oCurrOrderPos = oPurchaseOrder.Positions(lOrderPosCounter).oMember
                                End If
                                ' Example: counter at 3 with positions 2 and 1 deleted. The first
                                ' step goes to 2, then the loop goes through 1 to 0 and stops
                                ' there.
                                If oCurrOrderPos.lProp("PosDeleted") <> 0 Or oCurrOrderPos.lProp("PosType") = 6 Then
                                    Do Until oCurrOrderPos.lProp("PosDeleted") = 0 Or lOrderPosCounter = 0
                                        If lOrderPosCounter > 0 Then
                                            lOrderPosCounter = lOrderPosCounter - 1
                                        End If
                                        If lOrderDataType = wfEnOderDataType.Sales Then
                                            oCurrOrderPos = oSalesOrder.Positions(lOrderPosCounter).oMember
                                        Else
                                            oCurrOrderPos = oPurchaseOrder.Positions(lOrderPosCounter).oMember
                                        End If
                                    Loop
                                End If
                            Else
                            End If
                        ' Both markers are matched only so that they return an empty string
                        ' instead of falling through to the Case Else property lookup.
                        Case "ORDERSTART"
                        Case "ORDEREND"
                        ' Builds a public image URL for the position's attached document from
                        ' these parts: the web root, the customupload folder, the encrypted
                        ' current database name as a path segment, and the DocumentPath stored in
                        ' tdDocuments for that DocumentID. The image height is msPosDocumentHeight
                        ' in centimetres. A PosDocument of 0 or less yields an empty string.
                        Case "DOCUMENTPUB"
                            Dim lDoc As Integer
                            lDoc = oCurrOrderPos.lProp("PosDocument")
                            If lDoc > 0 Then
                                sHref = msCurrentDatabase
                                sHref = gsEncryptString(sHref)
                                sHref = msWebPageRoot & "/customupload/" & sHref & "/" & gsGetDBValue(moClientInfo, "DocumentPath", "tdDocuments", "DocumentID=" & lDoc)
                                msGetDataCodeData = "<IMG style='height:" & msPosDocumentHeight & "cm' SRC='" & sHref & "'>"
                            Else
                                msGetDataCodeData = ""
                            End If
                        ' Produces the same image tag as DOCUMENTPUB, but the source URL comes
                        ' from gsGetDocumentLink instead of being built from the upload folder.
                        Case "DOCUMENT"
                            Dim lDoc As Integer
                            lDoc = oCurrOrderPos.lProp("PosDocument")
                            If lDoc > 0 Then
                                sHref = gsGetDocumentLink(moClientInfo, False, lDoc)
                                msGetDataCodeData = "<IMG style='height:" & msPosDocumentHeight & "cm' SRC='" & sHref & "'>"
                            Else
                                msGetDataCodeData = ""
                            End If
                        ' Works like DOCUMENT, but prints nothing while mbInRepeatLastDesignRow is
                        ' set. The tag also carries the attribute wfNoRepeat=-1.
                        Case "DOCUMENTNOREPEAT"
                            Dim lDoc As Integer
                            lDoc = oCurrOrderPos.lProp("PosDocument")
                            If lDoc > 0 And Not (mbInRepeatLastDesignRow) Then
                                sHref = gsGetDocumentLink(moClientInfo, False, lDoc)
                                msGetDataCodeData = "<IMG wfNoRepeat=-1 style='height:" & msPosDocumentHeight & "cm' SRC='" & sHref & "'>"
                            Else
                                msGetDataCodeData = ""
                            End If
                        ' The tax codes read the current tax entry, oCurrSalesTax or
                        ' oCurrPurchaseTax according to the order type, and format it with two
                        ' decimals. Any other order type leaves the result empty.
                        Case "TAXVALUE"
                            Select Case lOrderDataType
                                Case wfEnOderDataType.Sales
                                    msGetDataCodeData = gsFormatNumber(oCurrSalesTax.cTaxValue, 2)
                                Case wfEnOderDataType.Purchase
                                    msGetDataCodeData = gsFormatNumber(oCurrPurchaseTax.cTaxValue, 2)
                            End Select

                        Case "TAXBASE"
                            Select Case lOrderDataType
                                Case wfEnOderDataType.Sales
                                    msGetDataCodeData = gsFormatNumber(oCurrSalesTax.cTaxBase, 2)
                                Case wfEnOderDataType.Purchase
                                    msGetDataCodeData = gsFormatNumber(oCurrPurchaseTax.cTaxBase, 2)

                            End Select
                        ' When glGetTaxCalculation returns 2 for the tax key, "0" is printed
                        ' instead of the stored rate. If the order type is neither sales nor
                        ' purchase, lNewTaxKey and cTotal keep their default of 0.
                        Case "TAXRATE"
                            Select Case lOrderDataType
                                Case wfEnOderDataType.Sales
                                    lNewTaxKey = oCurrSalesTax.lTaxKey
                                    cTotal = oCurrSalesTax.cTaxRate
                                Case wfEnOderDataType.Purchase
                                    lNewTaxKey = oCurrPurchaseTax.lTaxKey
                                    cTotal = oCurrPurchaseTax.cTaxRate
                            End Select

                            If glGetTaxCalculation(moClientInfo, lNewTaxKey) = 2 Then
                                msGetDataCodeData = "0"
                            Else
                                msGetDataCodeData = gsFormatNumber(cTotal, 2)
                            End If

                        ' Chooses the label for the tax line. Calculation mode 2 prints the tax
                        ' group description. Otherwise PriceType 0 selects the "zzgl. MwSt" key
                        ' and any other PriceType selects the "incl. MwSt" key. Every label is
                        ' translated into the order's language.
                        Case "TAXINFOTEXT"
                            Select Case lOrderDataType
                                Case wfEnOderDataType.Sales
                                    lTaxKey = oCurrSalesTax.lTaxKey
                                Case wfEnOderDataType.Purchase
                                    lTaxKey = oCurrPurchaseTax.lTaxKey
                            End Select

                            If glGetTaxCalculation(moClientInfo, lTaxKey) = 2 Then
                                msGetDataCodeData = gsTranslateUserLanguage(moClientInfo, gsGetTaxGroupDesc(moClientInfo, lTaxKey), oDynOrderMember.sProp("Language"))
                            Else
                                If oDynOrderMember.lProp("PriceType") = 0 Then
                                    msGetDataCodeData = gsTranslateUserLanguage(moClientInfo, "zzgl. MwSt", oDynOrderMember.sProp("Language"))
                                Else
                                    msGetDataCodeData = gsTranslateUserLanguage(moClientInfo, "incl. MwSt", oDynOrderMember.sProp("Language"))
                                End If
                            End If
                        Case "CURRENCYSIGN"
                            msGetDataCodeData = sCurrencySign
                        ' Returns only a translated fixed label and reads no position data.
                        Case "PERCENTFROM"
                            msGetDataCodeData = gsTranslateUserLanguage(moClientInfo, "% aus", oDynOrderMember.sProp("Language"))
                        ' Prints the position's CustomTableHTML through the page-break splitter.
                        ' If msTempText already holds text, that text is split instead of the
                        ' position's own HTML. When msTempText is non-empty after the split,
                        ' mbRepeatLastDesignRow is set so the same design row is printed again for
                        ' the remaining text.
                        Case "CUSTOMTABLEHTML"

                            sString = oCurrOrderPos.sProp("CustomTableHTML")
                            If sString <> "" Then
                                If msTempText <> "" Then
                                    ' mnGetFieldWidth returns the width of the current cell
                                    ' (mlCurrRow, mlCurrCol) in the member recorded before the
                                    ' break. Continuation pieces are therefore split to the same
                                    ' width.
                                    sString = msCheckTextPB(msTempText, "CustomTableHTML", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                                Else
                                    sString = msCheckTextPB(sString, "CustomTableHTML", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                                End If
                                If msTempText <> "" Then
                                    mbRepeatLastDesignRow = True
                                Else
                                End If
                            End If
                            msGetDataCodeData = sString
                        ' Prints the combinations text only for positions with CombinationsMark 1
                        ' or the IsResourceList flag. msMemberIDbeforePB is captured only on the
                        ' first call, so later continuation calls still measure the width in the
                        ' original member.
                        Case "COMBINATIONS"
                            If msMemberIDbeforePB = "" Then msMemberIDbeforePB = msCurrMemberID
                            If oCurrOrderPos.lProp("CombinationsMark") = 1 Or oCurrOrderPos.bProp("IsResourceList") Then
                                Select Case lOrderDataType
                                    Case wfEnOderDataType.Sales
                                        sString = AspSalesTools.SalesOrderInfo.gsGetCombinationsText(moClientInfo, oSalesOrder, oSalesOrder.Positions(lOrderPosCounter))
                                    Case wfEnOderDataType.Purchase
                                End Select
                                ' The generated HTML marks its elements with class clsComb. That
                                ' class is replaced by an inline Arial style whose font size comes
                                ' from msSTDCombTextFontSize.
                                If sString <> "" Then sString = Replace(sString, "class=""clsComb""", "style='FONT-SIZE:" & msSTDCombTextFontSize & "pt;FONT-FAMILY: arial'")
                                ' Splits in the "Combinations_Variants_Only_TR" mode. Continuation
                                ' text in msTempText takes precedence over the freshly built text.
                                If msTempText <> "" Then
                                    sString = msCheckTextPB(msTempText, "Combinations_Variants_Only_TR", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                                Else
                                    sString = msCheckTextPB(sString, "Combinations_Variants_Only_TR", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                                End If
                                If msTempText <> "" Then
                                    mbRepeatLastDesignRow = True
                                Else
                                End If
                            End If
                            msGetDataCodeData = sString
                        ' Same as COMBINATIONS but split in the "CustomTableHTML" mode. The repeat
                        ' flag is checked even when the position has no combinations, so pending
                        ' msTempText still requests a repeated row.
                        Case "COMBINATIONSTABLE"
                            If msMemberIDbeforePB = "" Then msMemberIDbeforePB = msCurrMemberID
                            If oCurrOrderPos.lProp("CombinationsMark") = 1 Or oCurrOrderPos.bProp("IsResourceList") Then
                                Select Case lOrderDataType
                                    Case wfEnOderDataType.Sales
                                        sString = AspSalesTools.SalesOrderInfo.gsGetCombinationsText(moClientInfo, oSalesOrder, oSalesOrder.Positions(lOrderPosCounter))
                                    Case wfEnOderDataType.Purchase
                                End Select
                                If sString <> "" Then sString = Replace(sString, "class=""clsComb""", "style='FONT-SIZE:" & msSTDCombTextFontSize & "pt;FONT-FAMILY: arial'")
                                If msTempText <> "" Then
                                    sString = msCheckTextPB(msTempText, "CustomTableHTML", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                                Else
                                    sString = msCheckTextPB(sString, "CustomTableHTML", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                                End If
                            End If
                            If msTempText <> "" Then
                                mbRepeatLastDesignRow = True
                            Else
                            End If
                            msGetDataCodeData = sString
                        ' Older variant: only CombinationsMark 1 counts, and the text is returned
                        ' without page-break splitting or repeat handling.
                        Case "COMBINATIONSOLD"
                            If oCurrOrderPos.lProp("CombinationsMark") = 1 Then
                                Select Case lOrderDataType
                                    Case wfEnOderDataType.Sales
                                        sString = AspSalesTools.SalesOrderInfo.gsGetCombinationsText(moClientInfo, oSalesOrder, oSalesOrder.Positions(lOrderPosCounter))
                                    Case wfEnOderDataType.Purchase
                                End Select
                                If sString <> "" Then sString = Replace(sString, "class=""clsComb""", "style='FONT-SIZE:" & msSTDCombTextFontSize & "pt;FONT-FAMILY: arial'")
                            End If
                            msGetDataCodeData = sString
                        ' Form variant of COMBINATIONS: the clsComb class is replaced by the text
                        ' of msFormSTDFontSize inserted into the tag, instead of the fixed Arial
                        ' style.
                        Case "COMBINATIONSFRMS"
                            If msMemberIDbeforePB = "" Then msMemberIDbeforePB = msCurrMemberID
                            If oCurrOrderPos.lProp("CombinationsMark") = 1 Or oCurrOrderPos.bProp("IsResourceList") Then
                                Select Case lOrderDataType
                                    Case wfEnOderDataType.Sales
                                        sString = AspSalesTools.SalesOrderInfo.gsGetCombinationsText(moClientInfo, oSalesOrder, oSalesOrder.Positions(lOrderPosCounter))
                                    Case wfEnOderDataType.Purchase
                                End Select
                                If sString <> "" Then sString = Replace(sString, "class=""clsComb""", " " & msFormSTDFontSize & " ")
                                If msTempText <> "" Then
                                    sString = msCheckTextPB(msTempText, "Combinations_Variants_Only_TR", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                                Else
                                    sString = msCheckTextPB(sString, "Combinations_Variants_Only_TR", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                                End If
                            End If
                            If msTempText <> "" Then
                                mbRepeatLastDesignRow = True
                            Else
                            End If
                            msGetDataCodeData = sString
                        ' Variants text of the current position, taken from the sales or purchase
                        ' helper according to the order type. If the returned HTML contains the
                        ' marker trSerialNumbers, the "SerialNumbers" split mode is used;
                        ' otherwise "Combinations_Variants" is used. An empty variants text skips
                        ' splitting and repeat handling completely.
                        Case "VARIANTS"
                            Select Case lOrderDataType
                                Case wfEnOderDataType.Sales
                                    sSerialNumbers = AspSalesTools.SalesOrderInfo.gsGetVariantsText(moClientInfo, oSalesOrder, oSalesOrder.Positions(lOrderPosCounter), True)
                                Case wfEnOderDataType.Purchase
                                    sSerialNumbers = AspPurchaseTools.PurchaseOrderInfo.gsGetVariantsText(moClientInfo, oPurchaseOrder, oPurchaseOrder.Positions(lOrderPosCounter), True)
                            End Select

                            If msMemberIDbeforePB = "" Then msMemberIDbeforePB = msCurrMemberID
                            If sSerialNumbers <> "" Then
                                sSerialNumbers = Replace(sSerialNumbers, "class=""clsComb""", "style='FONT-SIZE:" & msSTDCombTextFontSize & "pt;FONT-FAMILY: arial'")
                                If sSerialNumbers <> "" Then sSerialNumbers = Replace(sSerialNumbers, "class=""clsComb""", "style='FONT-SIZE:" & msSTDCombTextFontSize & "pt;FONT-FAMILY: arial'")
                                If msTempText <> "" Then
                                    ' Even when continuing from msTempText, the split mode is
                                    ' chosen by looking for the marker in the freshly built
                                    ' variants text, not in msTempText.
                                    If InStr(1, sSerialNumbers, "trSerialNumbers") = 0 Then
                                        sSerialNumbers = msCheckTextPB(msTempText, "Combinations_Variants", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                                    Else
                                        sSerialNumbers = msCheckTextPB(msTempText, "SerialNumbers", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                                    End If
                                Else
                                    If InStr(1, sSerialNumbers, "trSerialNumbers") = 0 Then
                                        sSerialNumbers = msCheckTextPB(sSerialNumbers, "Combinations_Variants", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                                    Else
                                        sSerialNumbers = msCheckTextPB(sSerialNumbers, "SerialNumbers", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                                    End If
                                End If
                                If msTempText <> "" Then
                                    mbRepeatLastDesignRow = True
                                Else
                                End If
                            End If
                            msGetDataCodeData = sSerialNumbers
                        ' Older variant without splitting; any order type other than sales uses
                        ' the purchase helper.
                        Case "VARIANTSOLD"
                            Select Case lOrderDataType
                                Case wfEnOderDataType.Sales
                                    sSerialNumbers = AspSalesTools.SalesOrderInfo.gsGetVariantsText(moClientInfo, oSalesOrder, oSalesOrder.Positions(lOrderPosCounter), True)
                                Case Else
                                    sSerialNumbers = AspPurchaseTools.PurchaseOrderInfo.gsGetVariantsText(moClientInfo, oPurchaseOrder, oPurchaseOrder.Positions(lOrderPosCounter), True)
                            End Select
                            If sSerialNumbers <> "" Then sSerialNumbers = Replace(sSerialNumbers, "class=""clsComb""", "style='FONT-SIZE:" & msSTDCombTextFontSize & "pt;FONT-FAMILY: arial'")
                            msGetDataCodeData = sSerialNumbers
                        ' Reads the POSTEXT property of the current position through msAddNodeProp
                        ' and decodes XML entities. "$Doc," placeholders are expanded by
                        ' msFillDocuments only when one occurs.
                        Case "POSTEXT"
                            msGetDataCodeData = msXMLDecode(msAddNodeProp(sDataCode, oCurrOrderPos))
                            If InStr(1, msGetDataCodeData, "$Doc,") > 0 Then msGetDataCodeData = msFillDocuments(moClientInfo, msGetDataCodeData)

                        Case "POSTEXTFRMS"
                            ' Removes every "size=" substring before decoding. For example, <font
                            ' size=3> becomes <font 3>.
                            msGetDataCodeData = msXMLDecode(Replace(msAddNodeProp("POSTEXT", oCurrOrderPos), "size=", ""))
                            If InStr(1, msGetDataCodeData, "$Doc,") > 0 Then msGetDataCodeData = msFillDocuments(moClientInfo, msGetDataCodeData)
                        ' Position text with page-break splitting in the "PosText" mode. As with
                        ' CUSTOMTABLEHTML, continuation text in msTempText replaces the fresh
                        ' text, and leftover text requests a repeated design row.
                        Case "POSTEXTPB"
                            sString = msXMLDecode(msAddNodeProp("POSTEXT", oCurrOrderPos))
                            If InStr(1, sString, "$Doc,") > 0 Then sString = msFillDocuments(moClientInfo, sString)
                            If msMemberIDbeforePB = "" Then msMemberIDbeforePB = msCurrMemberID
                            If sString <> "" Then
                                If msTempText <> "" Then
                                    sString = msCheckTextPB(msTempText, "PosText", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                                Else
                                    sString = msCheckTextPB(sString, "PosText", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                                End If
                            End If

                            If msTempText <> "" Then
                                mbRepeatLastDesignRow = True
                            Else
                            End If
                            msGetDataCodeData = sString
                        ' Form variant with splitting. Unlike POSTEXTPB, it measures the width
                        ' with msCurrMemberID rather than the member recorded before the break,
                        ' and it counts repeats in mlDesignRowRepeatCounter.
                        Case "POSTEXTFRMSPB"
                            sString = msXMLDecode(Replace(msAddNodeProp("POSTEXT", oCurrOrderPos), "size=", ""))
                            If InStr(1, sString, "$Doc,") > 0 Then sString = msFillDocuments(moClientInfo, sString)
                            If msMemberIDbeforePB = "" Then msMemberIDbeforePB = msCurrMemberID
                            If sString <> "" Then
                                If msTempText <> "" Then
                                    sString = msCheckTextPB(msTempText, "PosText", mnGetFieldWidth(mlCurrRow, mlCurrCol, msCurrMemberID))
                                Else
                                    sString = msCheckTextPB(sString, "PosText", mnGetFieldWidth(mlCurrRow, mlCurrCol, msCurrMemberID))
                                End If
                            End If
                            If msTempText <> "" Then
                                mbRepeatLastDesignRow = True
                                mlDesignRowRepeatCounter = mlDesignRowRepeatCounter + 1
                            Else
                            End If
                            msGetDataCodeData = sString

                            ' In preview with bMakePreviewPBButtons, the text is wrapped in a div
                            ' that turns yellow on hover. On double-click it calls the page
                            ' function mEditMemoText with the OrderID and OrderPosID; the script's
                            ' try/catch absorbs errors when that function is not defined.
                            If bMakePreviewPBButtons Then
                                msGetDataCodeData = "<div  ondblclick='try{mEditMemoText(" & oCurrOrderPos.lProp("OrderID") & "," & oCurrOrderPos.lProp("OrderPosID") & ");}catch(e){}'  style='background-Color:''  onmouseout=""this.style.backgroundColor='';""  onmouseover=""this.style.backgroundColor='yellow';""> " & msGetDataCodeData
                                msGetDataCodeData = msGetDataCodeData & "</div>"
                            End If
                            ' The outer div applies msFormSTDFontSize to the whole output,
                            ' including the preview wrapper.
                            msGetDataCodeData = "<div " & msFormSTDFontSize & " >" & msGetDataCodeData & "</div>"
                            ' Caps the continuation. The counter rises by one for each call that
                            ' leaves text pending. Once it exceeds 15, the repeat flag and the
                            ' counter are reset even if text remains.
                            If mlDesignRowRepeatCounter > 15 Then
                                mbRepeatLastDesignRow = False
                                mlDesignRowRepeatCounter = 0
                            End If
                        ' Older position text codes: decoded text only, without document expansion
                        ' or splitting. msAddNodeProp is called with the code itself as the
                        ' property name.
                        Case "POSTEXTOLD"
                            msGetDataCodeData = msXMLDecode(msAddNodeProp(sDataCode, oCurrOrderPos))
                        Case "POSTEXTINTERACT"
                            msGetDataCodeData = msXMLDecode(msAddNodeProp(sDataCode, oCurrOrderPos))
                        ' Label for the discount column. DiscountType 2 selects the translated
                        ' "Aufschlag" key and any other type the "Rabatt" key, each followed by
                        ' "(%)". A zero discount prints nothing.
                        Case "DISCOUNTINFOTEXT"
                            If oCurrOrderPos.cProp("Discount") <> 0 Then
                                If oCurrOrderPos.lProp("DiscountType") = 2 Then
                                    msGetDataCodeData = gsTranslateUserLanguage(moClientInfo, "Aufschlag", oDynOrderMember.sProp("Language")) & "(%)"
                                Else
                                    msGetDataCodeData = gsTranslateUserLanguage(moClientInfo, "Rabatt", oDynOrderMember.sProp("Language")) & "(%)"
                                End If
                            Else
                                msGetDataCodeData = ""
                            End If
                        Case "DISCOUNTCOMPLETE"
                            ' The flag is set before the zero check, so it records that the code
                            ' was used even for positions without a discount. The text is the
                            ' label, the percentage and the discount amount (DiscountS), both
                            ' numbers formatted with lFormat.
                            mbDiscountPrinted = True
                            If oCurrOrderPos.cProp("Discount") <> 0 Then
                                If oCurrOrderPos.lProp("DiscountType") = 2 Then
                                    msGetDataCodeData = gsTranslateUserLanguage(moClientInfo, "Aufschlag", oDynOrderMember.sProp("Language")) & " " & msAddNodeProp("Discount", oCurrOrderPos, lFormat) & " %   " & msAddNodeProp("DiscountS", oCurrOrderPos, lFormat)
                                Else
                                    msGetDataCodeData = gsTranslateUserLanguage(moClientInfo, "Rabatt", oDynOrderMember.sProp("Language")) & " " & msAddNodeProp("Discount", oCurrOrderPos, lFormat) & " %   " & msAddNodeProp("DiscountS", oCurrOrderPos, lFormat)
                                End If
                            End If
                        ' Prefers the position's ReferenceNumber with the "Ihre Artikelnummer:"
                        ' label. Only when that is empty is the PurchaseNumber used, with the
                        ' "Bestellnummer:" label. When both are empty, the result is an empty
                        ' string.
                        Case "REFERENCEARTTEXT"
                            sString = oCurrOrderPos.sProp("ReferenceNumber")
                            If sString <> "" Then
                                sString = gsTranslateUserLanguage(moClientInfo, "Ihre Artikelnummer:", oDynOrderMember.sProp("Language")) & " " & sString
                            Else
                                sString = oCurrOrderPos.sProp("PurchaseNumber")
                                If sString <> "" Then
                                    sString = gsTranslateUserLanguage(moClientInfo, "Bestellnummer:", oDynOrderMember.sProp("Language")) & " " & sString
                                End If
                            End If
                            msGetDataCodeData = sString
                        ' Older footer code. Line feeds become <br>, and with mbReplaceCHR32 each
                        ' pair of spaces becomes "&nbsp" plus a space. Member type 5 returns a
                        ' translated message instead of the text.
                        Case "FOOTERTEXTOLD"
                            sFooterText = Replace(oDynOrderMember.sProp("FooterText"), Chr(10), "<br>", True)
                            If mbReplaceCHR32 Then
                                sFooterText = Replace(sFooterText, Chr(32) & Chr(32), "&nbsp" & Chr(32))
                            End If
                            If mnMemberTypeID = 5 Then
                                msGetDataCodeData = gsTranslate(moClientInfo, "Der DataCode (FOOTERTEXT) kann nicht im Seitenfuß ausgegeben werden. Ändern Sie Ihr Layout.")
                            Else
                                If sFooterText <> "" Then
                                    ' An explicit $FF$ marker is replaced with the page-break
                                    ' markup from msGetPageBreakTop, and the page counter rises by
                                    ' one. Without a marker and with mbFooterPB set, the text is
                                    ' split at the fixed width 17. The split result is used only
                                    ' if it contains $FF$; otherwise the unsplit text is printed.
                                    If InStr(1, sFooterText, "$FF$", CompareMethod.Text) > 0 Then
                                        msGetDataCodeData = Replace(sFooterText, "$FF$", msGetPageBreakTop(glCInt(msCurrMemberID), msFormID, msPreview, False), True)
                                        mnPageCounter = mnPageCounter + 1
                                    Else
                                        If mbFooterPB Then
                                            sHeaderText = msCheckTextPB(sFooterText, "HeaderFooter", 17)
                                            If InStr(1, sHeaderText, "$FF$", CompareMethod.Text) > 0 Then
                                                msGetDataCodeData = Replace(sHeaderText, "$FF$", msGetPageBreakTop(glCInt(msCurrMemberID), msFormID, msPreview, False), True)
                                                mnPageCounter = mnPageCounter + 1
                                            Else
                                                msGetDataCodeData = sFooterText
                                            End If
                                        Else
                                            msGetDataCodeData = sFooterText
                                        End If
                                    End If
                                End If
                            End If
                        ' Older header code with the same flow as FOOTERTEXTOLD, using HeaderText
                        ' and mbHeaderPB.
                        Case "HEADERTEXTOLD"
                            sHeaderText = Replace(oDynOrderMember.sProp("HeaderText"), Chr(10), "<br>", True)
                            If mbReplaceCHR32 Then
                                sHeaderText = Replace(sHeaderText, Chr(32) & Chr(32), "&nbsp" & Chr(32))
                            End If

                            If mnMemberTypeID = 5 Then
                                msGetDataCodeData = gsTranslate(moClientInfo, "Der DataCode (HEADERTEXT) kann nicht im Seitenfuß ausgegeben werden. Ändern Sie Ihr Layout.")
                            Else
                                If sHeaderText <> "" Then
                                    If InStr(1, sHeaderText, "$FF$", CompareMethod.Text) > 0 Then
                                        msGetDataCodeData = Replace(sHeaderText, "$FF$", msGetPageBreakTop(glCInt(msCurrMemberID), msFormID, msPreview, False), True)
                                        mnPageCounter = mnPageCounter + 1
                                    Else
                                        If mbHeaderPB Then
                                            sPBHeaderText = msCheckTextPB(sHeaderText, "HeaderFooter", 17)
                                            If InStr(1, sPBHeaderText, "$FF$", CompareMethod.Text) > 0 Then
                                                msGetDataCodeData = Replace(sPBHeaderText, "$FF$", msGetPageBreakTop(glCInt(msCurrMemberID), msFormID, msPreview, False), True)
                                                mnPageCounter = mnPageCounter + 1
                                            Else
                                                msGetDataCodeData = sHeaderText
                                            End If
                                        Else
                                            msGetDataCodeData = sHeaderText
                                        End If
                                    End If
                                End If
                            End If

                        ' Current header code. HEADERTEXTFORMAT also keeps double spaces. Both
                        ' split in the "HeaderFooterNew" mode at the field width of the member
                        ' recorded before the break.
                        Case "HEADERTEXT", "HEADERTEXTFORMAT"
                            sHeaderText = Replace(oDynOrderMember.sProp("HeaderText"), Chr(10), "<br>", True)
                            If UCase(sDataCode) = "HEADERTEXTFORMAT" Then sHeaderText = Replace(sHeaderText, Chr(32) & Chr(32), "&nbsp" & Chr(32))
                            If msMemberIDbeforePB = "" Then msMemberIDbeforePB = msCurrMemberID
                            If sHeaderText <> "" Then
                                If msTempText <> "" Then
                                    sHeaderText = msCheckTextPB(msTempText, "HeaderFooterNew", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                                Else
                                    sHeaderText = msCheckTextPB(sHeaderText, "HeaderFooterNew", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                                End If
                            End If
                            ' Remaining text requests a repeated header design row and is counted.
                            ' When nothing remains, msMemberIDbeforePB is cleared so the next code
                            ' records its own member again.
                            If msTempText <> "" Then
                                mbRepeatLastHeaderDesignRow = True
                                mlDesignRowRepeatCounter = mlDesignRowRepeatCounter + 1
                            Else
                                msMemberIDbeforePB = ""
                            End If
                            ' Caps header continuation: on the tenth counted call the repeat flag
                            ' and the counter are reset.
                            If mlDesignRowRepeatCounter >= 10 Then
                                mbRepeatLastHeaderDesignRow = False
                                mlDesignRowRepeatCounter = 0
                            End If
                            msGetDataCodeData = sHeaderText


                        ' Current footer code with explicit page breaks. vbCrLf is replaced before
                        ' the bare line feed, so no carriage return is left in front of a <br>.
                        Case "FOOTERTEXT", "FOOTERTEXTFORMAT"
                            sTempString = ""
                            sFooterText = Replace(oDynOrderMember.sProp("FooterText"), vbCrLf, "<br>", True)
                            sFooterText = Replace(sFooterText, Chr(10), "<br>", True)
                            If UCase(sDataCode) = "FOOTERTEXTFORMAT" Then
                                sFooterText = Replace(sFooterText, Chr(32) & Chr(32), "&nbsp" & Chr(32))
                            End If
                            If msTempText <> "" Then
                                ' n is the position of the $FF$ marker. When it is non-zero, the
                                ' text after the four-character marker is held in sTempString and
                                ' only the part before it is processed now. Pending msTempText is
                                ' searched in preference to the fresh footer text. Example:
                                ' FooterText "A$FF$B" with nothing pending gives sFooterText "A"
                                ' and sTempString "B".
                                n = InStr(-1, msTempText, "$FF$", True)
                                If n <> 0 Then
                                    sTempString = Mid(msTempText, n + 4)
                                    msTempText = Left(msTempText, n - 1)
                                End If
                            Else
                                n = InStr(-1, sFooterText, "$FF$", True)
                                If n <> 0 Then
                                    sTempString = Mid(sFooterText, n + 4)
                                    sFooterText = Left(sFooterText, n - 1)
                                End If
                            End If

                            If sFooterText <> "" Then
                                If msTempText <> "" Then
                                    sFooterText = msCheckTextPB(msTempText, "HeaderFooterNew", mnGetFieldWidth(mlCurrRow, mlCurrCol, msCurrMemberID))
                                Else
                                    sFooterText = msCheckTextPB(sFooterText, "HeaderFooterNew", mnGetFieldWidth(mlCurrRow, mlCurrCol, msCurrMemberID))
                                End If
                            End If
                            ' When text followed a marker, the page size is set to the form height
                            ' minus the footer height, and the remaining height is set to zero.
                            ' The tail is then stored in msTempText after any text the split left
                            ' pending, joined with a new $FF$ marker so the next call splits there
                            ' again. In the example above, with nothing left pending, msTempText
                            ' becomes "B".
                            If sTempString <> "" Then
                                mnCurrPageSize = myVal(msFormHeight) - mnCurrFooterHeight
                                mnCurrPageRestHeight = 0
                                If msTempText <> "" Then
                                    msTempText = msTempText & "$FF$" & sTempString
                                Else
                                    msTempText = sTempString
                                End If
                            End If
                            ' Same repeat bookkeeping as HEADERTEXT: remaining text requests a
                            ' repeated header row and is counted, and no remaining text clears
                            ' msMemberIDbeforePB.
                            If msTempText <> "" Then
                                mbRepeatLastHeaderDesignRow = True
                                mlDesignRowRepeatCounter = mlDesignRowRepeatCounter + 1
                            Else
                                msMemberIDbeforePB = ""
                            End If
                            ' The footer allows up to 20 counted continuation calls before the
                            ' flag and the counter are reset.
                            If mlDesignRowRepeatCounter >= 20 Then
                                mbRepeatLastHeaderDesignRow = False
                                mlDesignRowRepeatCounter = 0
                            End If
                            msGetDataCodeData = sFooterText

                        ' Older footer variant that always keeps double spaces, regardless of
                        ' mbReplaceCHR32; otherwise it matches FOOTERTEXTOLD.
                        Case "FOOTERTEXTFORMATOLD"
                            sFooterText = Replace(oDynOrderMember.sProp("FooterText"), Chr(10), "<br>", True)
                            sFooterText = Replace(sFooterText, Chr(32) & Chr(32), "&nbsp" & Chr(32))
                            If mnMemberTypeID = 5 Then
                                msGetDataCodeData = gsTranslate(moClientInfo, "Der DataCode (FOOTERTEXT) kann nicht im Seitenfuß ausgegeben werden. Ändern Sie Ihr Layout.")
                            Else
                                If sFooterText <> "" Then
                                    If InStr(1, sFooterText, "$FF$", CompareMethod.Text) > 0 Then
                                        msGetDataCodeData = Replace(sFooterText, "$FF$", msGetPageBreakTop(glCInt(msCurrMemberID), msFormID, msPreview, False), True)
                                        mnPageCounter = mnPageCounter + 1
                                    Else
                                        If mbFooterPB Then
                                            sHeaderText = msCheckTextPB(sFooterText, "HeaderFooter", 17)
                                            If InStr(1, sHeaderText, "$FF$", CompareMethod.Text) > 0 Then
                                                msGetDataCodeData = Replace(sHeaderText, "$FF$", msGetPageBreakTop(glCInt(msCurrMemberID), msFormID, msPreview, False), True)
                                                mnPageCounter = mnPageCounter + 1
                                            Else
                                                msGetDataCodeData = sFooterText
                                            End If
                                        Else
                                            msGetDataCodeData = sFooterText
                                        End If
                                    End If
                                End If
                            End If
                        ' Older header variant that always keeps double spaces; otherwise it
                        ' matches HEADERTEXTOLD.
                        Case "HEADERTEXTFORMATOLD"
                            sHeaderText = Replace(oDynOrderMember.sProp("HeaderText"), Chr(10), "<br>", True)
                            sHeaderText = Replace(sHeaderText, Chr(32) & Chr(32), "&nbsp" & Chr(32))
                            If mnMemberTypeID = 5 Then
                                msGetDataCodeData = gsTranslate(moClientInfo, "Der DataCode (HEADERTEXT) kann nicht im Seitenfuß ausgegeben werden. Ändern Sie Ihr Layout.")
                            Else
                                If sHeaderText <> "" Then
                                    If InStr(1, sHeaderText, "$FF$", CompareMethod.Text) > 0 Then
                                        msGetDataCodeData = Replace(sHeaderText, "$FF$", msGetPageBreakTop(glCInt(msCurrMemberID), msFormID, msPreview, False), True)
                                        mnPageCounter = mnPageCounter + 1
                                    Else
                                        If mbHeaderPB Then
                                            sPBHeaderText = msCheckTextPB(sHeaderText, "HeaderFooter", 17)
                                            If InStr(1, sPBHeaderText, "$FF$", CompareMethod.Text) > 0 Then
                                                msGetDataCodeData = Replace(sPBHeaderText, "$FF$", msGetPageBreakTop(glCInt(msCurrMemberID), msFormID, msPreview, False), True)
                                                mnPageCounter = mnPageCounter + 1
                                            Else
                                                msGetDataCodeData = sHeaderText
                                            End If
                                        Else
                                            msGetDataCodeData = sHeaderText
                                        End If
                                    End If
                                End If
                            End If

                        ' Line feeds become <br>, and every single space becomes the literal text
                        ' "&nbsp".
                        Case "MEMOTEXTFORMAT"
                            msGetDataCodeData = Replace(oDynOrderMember.sProp("MemoText"), Chr(10), "<br>", True)
                            msGetDataCodeData = Replace(msGetDataCodeData, Chr(32), "&nbsp")
                        ' Address line from the general properties of the order's division
                        ' (DivisionNr), with an empty default.
                        Case "ADDRESSLINE"
                            msGetDataCodeData = gsCStr(gsGetGeneralPropertyDefault(moClientInfo, "AddressLine", "", oDynOrderMember.lProp("DivisionNr")))
                        Case "ADDRESSLINEF" 'There must be no space between TD and gsCrstr to enhance font characteristics
                            sAddressLine = gsCStr(gsGetGeneralPropertyDefault(moClientInfo, "AddressLine", "", oDynOrderMember.lProp("DivisionNr")))
                            ' Wraps the same address line in a one-cell table that is 250px wide,
                            ' centred, set in 6pt and given a bottom border.
                            msGetDataCodeData = "<DIV><TABLE><TR><TD colspan=1 width=250px  align=center STYLE='FONT-SIZE:6pt; border-bottom:1 black solid;'>" & sAddressLine & "</TD></TR></TABLE></DIV>"
                            'Übertrag
                        Case "CARRIER"
                            ' Prints the carry-over amount cCarrierLast with two decimals, only
                            ' when mbDisplayCarrier is set.
                            If mbDisplayCarrier Then
                                msGetDataCodeData = gsFormatNumber(cCarrierLast, 2)
                            Else
                                msGetDataCodeData = ""
                            End If
                        ' Footer form of the carry-over: the translated "Übertrag" label, a
                        ' non-breaking space, the currency sign and the amount.
                        Case "CARRIERCOMPLETEFOOTER"
                            If mbDisplayCarrier Then
                                sCarrierTotal = gsTranslateUserLanguage(moClientInfo, "Übertrag", oDynOrderMember.sProp("Language")) & "&nbsp;" & sCurrencySign & " " & gsFormatNumber(cCarrierLast, 2)
                                msGetDataCodeData = sCarrierTotal
                            Else
                                msGetDataCodeData = ""
                            End If
                        ' Header form of the carry-over. It depends on the page counter, printing
                        ' from the second page on, and not on mbDisplayCarrier.
                        Case "CARRIERCOMPLETEHEADER"
                            If mnPageCounter > 1 Then
                                sCarrierTotal = gsTranslateUserLanguage(moClientInfo, "Übertrag", oDynOrderMember.sProp("Language")) & "&nbsp;" & sCurrencySign & " " & gsFormatNumber(cCarrierLast, 2)
                                msGetDataCodeData = sCarrierTotal
                            Else
                                msGetDataCodeData = ""
                            End If
                        ' mnPageCounter is advanced by PAGEBREAK and by the $FF$ handling of the
                        ' older header and footer codes.
                        Case "ACTPAGE"
                            msGetDataCodeData = gsCStr(mnPageCounter)
                        ' Returns the literal token "$MAXPAGES$" instead of a number.
                        Case "MAXPAGES"
                            msGetDataCodeData = "$MAXPAGES$"
                        ' UNIT translates the position's unit name into the order language.
                        ' UNITNAME returns the name unchanged. UNITDESC looks up UnitDesc in
                        ' tdUnits by that name, quoted with gsStr2Sql, and then translates it.
                        Case "UNIT"
                            msGetDataCodeData = gsTranslateUserLanguage(moClientInfo, oCurrOrderPos.sProp("Unit"), oDynOrderMember.sProp("Language"))
                        Case "UNITNAME"
                            msGetDataCodeData = oCurrOrderPos.sProp("Unit")
                        Case "UNITDESC"
                            msGetDataCodeData = gsTranslateUserLanguage(moClientInfo, gsGetDBValue(moClientInfo, "UnitDesc", "tdUnits", "UnitName=" & gsStr2Sql(oCurrOrderPos.sProp("Unit"))), oDynOrderMember.sProp("Language"))
                        Case "LANGUAGE"
                            msGetDataCodeData = oDynOrderMember.sProp("Language")
                        Case "QUANTITY"
                            ' Format 6 uses the position's own QuantityDecimals; every other
                            ' format goes through msAddNodeProp. Example: "QUANTITY,6" with
                            ' QuantityDecimals 3 prints three decimals.
                            If lFormat = 6 Then
                                msGetDataCodeData = gsFormatNumber(oCurrOrderPos.cProp("Quantity"), oCurrOrderPos.lProp("QuantityDecimals"))
                            Else
                                msGetDataCodeData = msAddNodeProp(sDataCode, oCurrOrderPos, lFormat)
                            End If
                        Case "GROUPTITLE1"
                            ' Group titles print in bold only for positions with PosType 7; every
                            ' other position type gives an empty string.
                            msGetDataCodeData = IIf(oCurrOrderPos.lProp("PosType") <> 7, "", "<b>" & msAddNodeProp("NAME1", oCurrOrderPos, lFormat) & "</b>")

                        Case "GROUPTITLE2"
                            msGetDataCodeData = IIf(oCurrOrderPos.lProp("PosType") <> 7, "", "<b>" & msAddNodeProp("NAME2", oCurrOrderPos, lFormat) & "</b>")

                        Case "PRICE"
                            ' PosType 5 prints a non-breaking space instead of a price. Format 6
                            ' uses PriceDecimals only when it is 0 or more; a negative
                            ' PriceDecimals falls back to msAddNodeProp.
                            If oCurrOrderPos.lProp("PosType") = 5 Then
                                msGetDataCodeData = "&nbsp;"
                            Else
                                If lFormat = 6 And oCurrOrderPos.lProp("PriceDecimals") >= 0 Then
                                    msGetDataCodeData = gsFormatNumber(oCurrOrderPos.cProp("PRICE"), oCurrOrderPos.lProp("PriceDecimals"))
                                Else
                                    msGetDataCodeData = msAddNodeProp("PRICE", oCurrOrderPos, lFormat)
                                End If
                            End If
                        Case "PRICES"
                            ' Records that the layout uses PRICES.
                            mbPriceSFound = True
                            msGetDataCodeData = msAddNodeProp("PRICES", oCurrOrderPos, lFormat)
                        Case "PRICEDIV"
                            ' For PosType 5, a price is printed only when PRICE differs from
                            ' PRICES and the discount, read with format 2 and converted by glCInt,
                            ' is non-zero; otherwise nothing is printed. Other position types
                            ' print the price with the same decimals rule as PRICE.
                            If oCurrOrderPos.lProp("PosType") = 5 Then
                                If oCurrOrderPos.cProp("PRICE") <> oCurrOrderPos.cProp("PRICES") And glCInt(msAddNodeProp("Discount", oCurrOrderPos, 2)) <> 0 Then
                                    If lFormat = 6 And oCurrOrderPos.lProp("PriceDecimals") >= 0 Then
                                        msGetDataCodeData = gsFormatNumber(oCurrOrderPos.cProp("PRICE"), oCurrOrderPos.lProp("PriceDecimals"))
                                    Else
                                        msGetDataCodeData = msAddNodeProp("PRICE", oCurrOrderPos, lFormat)
                                    End If
                                Else
                                    'nix 
                                End If
                            Else
                                If lFormat = 6 And oCurrOrderPos.lProp("PriceDecimals") >= 0 Then
                                    msGetDataCodeData = gsFormatNumber(oCurrOrderPos.cProp("PRICE"), oCurrOrderPos.lProp("PriceDecimals"))
                                Else
                                    msGetDataCodeData = msAddNodeProp("PRICE", oCurrOrderPos, lFormat)
                                End If
                            End If
                        ' Like PRICEDIV, but without the discount test and without the format-6
                        ' decimals rule.
                        Case "PRICEDIV2"
                            If oCurrOrderPos.lProp("PosType") = 5 Then
                                If oCurrOrderPos.cProp("PRICE") <> oCurrOrderPos.cProp("PRICES") Then
                                    msGetDataCodeData = msAddNodeProp("PRICE", oCurrOrderPos, lFormat)
                                Else
                                    'nix 
                                End If
                            Else
                                msGetDataCodeData = msAddNodeProp("PRICE", oCurrOrderPos, lFormat)
                            End If
                        ' TOUR and PROJECT look up TourDesc or Matchcode by the order's ID. An ID
                        ' of 0 prints nothing.
                        Case "TOUR"
                            lTourID = oDynOrderMember.lProp("TourID")
                            If lTourID <> 0 Then
                                msGetDataCodeData = gsGetDBValue(moClientInfo, "TourDesc", "tdTours", "TourID=" & gsCStr(lTourID))
                            End If
                        Case "PROJECT"
                            lProjectID = oDynOrderMember.lProp("ProjectID")
                            If lProjectID <> 0 Then
                                msGetDataCodeData = gsGetDBValue(moClientInfo, "Matchcode", "tdProjects", "ProjectID=" & gsCStr(lProjectID))
                            End If
                        ' Looks up the condition description by its name in tdDeliveryConditions
                        ' and translates it; an empty condition name prints nothing.
                        ' SHIPMENTCONDITIONTRANSLATED works the same way on tdShipmentConditions.
                        Case "DELIVERYCONDITIONTRANSLATED"
                            Dim sDeliveryCondition As String
                            sDeliveryCondition = oDynOrderMember.sProp("DeliveryCondition")
                            If sDeliveryCondition <> "" Then
                                msGetDataCodeData = gsGetDBValue(moClientInfo, "DeliveryCondDesc", "tdDeliveryConditions", "tdDeliveryConditions.DeliveryCondName=" & gsStr2Sql(sDeliveryCondition))
                                msGetDataCodeData = gsTranslateUserLanguage(moClientInfo, msGetDataCodeData, oDynOrderMember.sProp("Language"))
                            Else

                            End If
                        Case "SHIPMENTCONDITIONTRANSLATED"
                            Dim sShipmentCondition As String
                            sShipmentCondition = oDynOrderMember.sProp("ShipmentCondition")
                            If sShipmentCondition <> "" Then
                                msGetDataCodeData = gsGetDBValue(moClientInfo, "ShipmentCondDesc", "tdShipmentConditions", "tdShipmentConditions.ShipmentCondName=" & gsStr2Sql(sShipmentCondition))
                                msGetDataCodeData = gsTranslateUserLanguage(moClientInfo, msGetDataCodeData, oDynOrderMember.sProp("Language"))
                            Else

                            End If
                        ' Tax note text for the order. lSalesTax is -1 unless gsDataSourceType is
                        ' "Purchase", in which case it is 0. The text is read from
                        ' tdTaxBusinessPartners for that SalesTax value and the order's TAXATION
                        ' id. Example: a purchase order with TAXATION 2 and no matching row falls
                        ' back to the EUTaxPrintText general property.
                        Case "USTGPARAGRAPH"
                            Dim sPrintText As String = ""
                            Dim lSalesTax As Integer = -1
                            Dim lTaxation As Integer
                            lTaxation = glCInt(msAddNodeProp("TAXATION", oDynOrderMember, 1))

                            If gsDataSourceType = "Purchase" Then
                                lSalesTax = 0
                            End If

                            Try 'No Tax settings in background
                                sPrintText = gsGetDBValue(moClientInfo, "PrintText", "tdTaxBusinessPartners", "SalesTax=" & lSalesTax & " And TaxID=" & lTaxation)
                            Catch e As Exception
                                'nop
                            End Try
                            ' A failed lookup leaves sPrintText empty, so this fallback and the
                            ' translation below still run. The fallback applies only to TAXATION
                            ' 2.
                            If sPrintText = "" And lTaxation = 2 Then
                                sPrintText = gsGetGeneralProperty(moClientInfo, "EUTaxPrintText")
                            End If
                            ' The § sign is converted to the HTML entity &sect; before
                            ' translation.
                            sPrintText = Replace(sPrintText, "§", "&sect;", True)
                            msGetDataCodeData = gsTranslateUserLanguage(moClientInfo, sPrintText, oDynOrderMember.sProp("Language"))
                        ' User data for the order's UserName. The description comes from
                        ' gsGetUserDesc; e-mail, telephone and fax come from tsUsers, matched on
                        ' UserInitials in DataSource3.
                        Case "USERDESC"
                            sUserDesc = gsGetUserDesc(moClientInfo, oDynOrderMember.sProp("UserName"))
                            msGetDataCodeData = sUserDesc
                        Case "USEREMAIL"
                            sUserDesc = gsGetDBValue(moClientInfo, "UserEmail", "tsUsers", "UserInitials=" & gsStr2Sql(oDynOrderMember.sProp("UserName")), "", wfEnumDataSources.DataSource3)
                            msGetDataCodeData = sUserDesc
                        Case "USERTELEPHONE"
                            sUserDesc = gsGetDBValue(moClientInfo, "UserTelePhone", "tsUsers", "UserInitials=" & gsStr2Sql(oDynOrderMember.sProp("UserName")), "", wfEnumDataSources.DataSource3)
                            msGetDataCodeData = sUserDesc
                        Case "USERFAX"
                            sUserDesc = gsGetDBValue(moClientInfo, "UserFax", "tsUsers", "UserInitials=" & gsStr2Sql(oDynOrderMember.sProp("UserName")), "", wfEnumDataSources.DataSource3)
                            msGetDataCodeData = sUserDesc
                        Case "ORDERTYPEDESC"
                            msGetDataCodeData = gsTranslateUserLanguage(moClientInfo, oDynOrderMember.sProp("OrderTypeDesc"), oDynOrderMember.sProp("Language"))
                        ' Printed only when the position has a delivery date that differs from the
                        ' order date returned by mdtGetOrderDate; otherwise the result stays
                        ' empty.
                        Case "DELIVERYDATETEXT"
                            sDeliveryDateText = oCurrOrderPos.sProp("DeliveryDate")
                            If sDeliveryDateText <> "" Then
                                If oCurrOrderPos.dtProp("DeliveryDate") <> mdtGetOrderDate(oDynOrderMember) Then
                                    msGetDataCodeData = gsTranslateUserLanguage(moClientInfo, "Liefertermin", oDynOrderMember.sProp("Language")) & ":" & sDeliveryDateText
                                End If
                            End If
                        Case "DELIVERYWEEK"
                            ' Uses the position's delivery date, or the order's date when no
                            ' position is current. It prints the week number from glDateToWeek, a
                            ' slash and the year, and prints nothing when gbDate rejects the
                            ' value.
                            If oCurrOrderPos Is Nothing Then
                                dtDeliveryWeek = oDynOrderMember.dtProp("DeliveryDate")
                            Else
                                dtDeliveryWeek = oCurrOrderPos.dtProp("DeliveryDate")
                            End If

                            If gbDate(dtDeliveryWeek) Then
                                msGetDataCodeData = CStr(glDateToWeek(dtDeliveryWeek)) & "/" & CStr(Year(dtDeliveryWeek))
                            End If
                        ' Same condition as DELIVERYDATETEXT, printed as the translated
                        ' "Lieferwoche" label followed by week/year.
                        Case "DELIVERYWEEKTEXT"
                            sDeliveryDateText = oCurrOrderPos.sProp("DeliveryDate")
                            If sDeliveryDateText <> "" Then
                                If oCurrOrderPos.dtProp("DeliveryDate") <> mdtGetOrderDate(oDynOrderMember) Then
                                    dtDeliveryWeek = oCurrOrderPos.dtProp("DeliveryDate")
                                    msGetDataCodeData = gsTranslateUserLanguage(moClientInfo, "Lieferwoche", oDynOrderMember.sProp("Language")) & ": " & glDateToWeek(dtDeliveryWeek) & "/" & Year(dtDeliveryWeek)
                                End If
                            End If
                        ' Reference number from the customer or supplier master, chosen by
                        ' gsDataSourceType; any other source type prints nothing.
                        Case "BASEDATAREFNUMBER"
                            If gsDataSourceType = "Sales" Then
                                sString = msAddNodeProp("CustomerNumber", oDynOrderMember)
                                msGetDataCodeData = gsGetDBValue(moClientInfo, "ReferenceNumber", "tdCustomers", "CustomerNumber=" & gsStr2Sql(sString))
                            ElseIf gsDataSourceType = "Purchase" Then
                                sString = msAddNodeProp("SupplierNumber", oDynOrderMember)
                                msGetDataCodeData = gsGetDBValue(moClientInfo, "ReferenceNumber", "tdSuppliers", "SupplierNumber=" & gsStr2Sql(sString))
                            End If
                        ' Builds up to two notes, each wrapped in <nobr>. The first appears when
                        ' PriceUnit is above 0 and not 1: "$1" becomes that quantity and "$2" the
                        ' translated unit, so PriceUnit 100 with unit "kg" gives "... 100 kg". The
                        ' second appears when PriceBasePrice is non-zero and is joined with <br>.
                        ' It fills "$1" with the base price, "$2" with the currency sign from
                        ' tdCurrencies and "$3" with the translated PriceBaseUnit.
                        Case "POSTEXTADD"
                            Dim dPriceUnit As Decimal
                            msGetDataCodeData = ""
                            dPriceUnit = oCurrOrderPos.cProp("PriceUnit")
                            If dPriceUnit > 0 And dPriceUnit <> 1 Then
                                sTempString = gsTranslateUserLanguage(moClientInfo, "Der Einzelpreis bezieht sich auf $1 $2", oDynOrderMember.sProp("Language"))
                                sTempString = Replace(sTempString, "$1", gsCStr(dPriceUnit), True)
                                msGetDataCodeData = "<nobr>" & Replace(sTempString, "$2", gsTranslateUserLanguage(moClientInfo, oCurrOrderPos.sProp("Unit"), oDynOrderMember.sProp("Language")), True) & "</nobr>"
                            End If
                            dPriceUnit = oCurrOrderPos.cProp("PriceBasePrice")
                            If dPriceUnit <> 0 Then
                                If msGetDataCodeData <> "" Then
                                    msGetDataCodeData = msGetDataCodeData & "<br>"
                                End If
                                ln = oCurrOrderPos.lProp("PriceDecimals")
                                ' A negative PriceDecimals falls back to two decimals for the base
                                ' price.
                                If ln < 0 Then ln = 2
                                sTempString = gsTranslateUserLanguage(moClientInfo, "Der Einzelpreis je $3 entspricht $1 $2", oDynOrderMember.sProp("Language"))
                                sTempString = Replace(sTempString, "$1", gsFormatNumber(dPriceUnit, ln), True)
                                sTempString = Replace(sTempString, "$2", gsGetDBValue(moClientInfo, "CurrSign", "tdCurrencies", "CurrUnit=" & gsStr2Sql(oDynOrderMember.sProp("CurrUnit"))), True)
                                msGetDataCodeData = msGetDataCodeData & "<nobr>" & Replace(sTempString, "$3", gsTranslateUserLanguage(moClientInfo, oCurrOrderPos.sProp("PriceBaseUnit"), oDynOrderMember.sProp("Language")), True) & "</nobr>"
                            End If
                        ' Both codes call msGetRefNumber. NOTRIM passes False as the second
                        ' argument, where CUSTOMREFERENCENUMBER passes True.
                        Case "CUSTOMREFERENCENUMBERNOTRIM"
                            msGetDataCodeData = msGetRefNumber(True, False, True)
                        Case "CUSTOMREFERENCENUMBER"
                            msGetDataCodeData = msGetRefNumber(True, True, True)
                        ' The code is built entirely by msBuildBESRCode; the account codes below
                        ' return general properties as strings.
                        Case "BESRCODE"
                            msGetDataCodeData = msBuildBESRCode()
                        Case "PTTACCOUNT"
                            msGetDataCodeData = gsCStr(gvntGetGeneralProperty(moClientInfo, "PTT_account"))
                        Case "BESRACCOUNT"
                            msGetDataCodeData = gsCStr(gvntGetGeneralProperty(moClientInfo, "BESR_pc_account"))
                        Case "BESRMEMBER"
                            msGetDataCodeData = gsCStr(gvntGetGeneralProperty(moClientInfo, "BESR_member"))
                            ' A member number without "-" is formatted as "01-<value>-<checksum>",
                            ' with the checksum computed by ToolFunctions.gsGetCheckSum from the
                            ' raw value. Example: "12345" becomes "01-12345-" followed by its
                            ' checksum. A value that already contains "-" is returned as stored.
                            If InStr(1, msGetDataCodeData, "-") = 0 Then
                                msGetDataCodeData = "01-" & msGetDataCodeData & "-" & ToolFunctions.gsGetCheckSum(msGetDataCodeData)
                            End If
                        ' Each code prints an asterisk: NOTCASHDISCOUNTABLE for positions flagged
                        ' NotCashDiscountable, and CASHDISCOUNTABLE for all other positions.
                        Case "NOTCASHDISCOUNTABLE"
                            If oCurrOrderPos.bProp("NotCashDiscountable") Then
                                msGetDataCodeData = "*"
                            End If
                        Case "CASHDISCOUNTABLE"

                            If Not oCurrOrderPos.bProp("NotCashDiscountable") Then
                                msGetDataCodeData = "*"
                            End If
                        Case "QUANTITYFORMULA"
                            ' Quantity formula text of the current position; any order type other
                            ' than sales uses the purchase helper.
                            Select Case lOrderDataType
                                Case wfEnOderDataType.Sales
                                    sString = AspSalesTools.SalesOrderInfo.gsGetQuantityFormulaText(moClientInfo, oSalesOrder, oSalesOrder.Positions(lOrderPosCounter))
                                Case Else
                                    sString = AspPurchaseTools.PurchaseOrderInfo.gsGetQuantityFormulaText(moClientInfo, oPurchaseOrder, oPurchaseOrder.Positions(lOrderPosCounter))
                            End Select
                            msGetDataCodeData = sString
                        ' These header fields are always read from oDynOrderMember, even while
                        ' positions are running, unlike the same names under Case Else.
                        Case "CUSTOMERNAME1"
                            msGetDataCodeData = msAddNodeProp("Name1", oDynOrderMember, lFormat)
                        Case "CUSTOMERNAME2"
                            msGetDataCodeData = msAddNodeProp("Name2", oDynOrderMember, lFormat)
                        Case "ORDERNUMBER"
                            msGetDataCodeData = msAddNodeProp("OrderNumber", oDynOrderMember, lFormat)
                        Case "BOOKINGDATE"
                            msGetDataCodeData = msAddNodeProp("BookingDate", oDynOrderMember, lFormat)
                        Case "COUNTER"
                            ' mlDataCodeCounter persists across calls and is incremented every
                            ' time the code is decoded, shared with the reporting COUNTER. lFormat
                            ' is passed to gsCharToString with "0" to build the Format pattern.
                            mlDataCodeCounter = mlDataCodeCounter + 1
                            msGetDataCodeData = Format(mlDataCodeCounter, gsCharToString("0", lFormat))
                        Case "PAGEBREAK"
                            ' Inserts the page-break markup for the current member and form, and
                            ' counts the new page.
                            msGetDataCodeData = msGetPageBreakTop(glCInt(msCurrMemberID), msFormID, msPreview, False)
                            mnPageCounter = mnPageCounter + 1
                        ' Renders another layout member, whose ID is lFormat, inline through
                        ' gsGetSectionHTML. The current member type and ID are saved before the
                        ' call and restored after it. mdCalculatedMaxOffsetHeight is set to zero
                        ' both before and after. With a debug flag, a small label with the member
                        ' description precedes the section, and with mbDebug also its ID.
                        Case "SUBLAYOUT"
                            Dim dCalculatedMaxOffsetHeight As Double
                            Dim lMemberTypeID As Integer, sMemberID As String
                            Dim sMemberName As String
                            dCalculatedMaxOffsetHeight = mdCalculatedMaxOffsetHeight
                            mdCalculatedMaxOffsetHeight = 0
                            lMemberTypeID = mnMemberTypeID
                            sMemberID = msCurrMemberID

                            If mbCustomDebug Or mbDebug Then
                                sMemberName = gsGetDBValue(moClientInfo, "MemberDesc", "tdPrintFormMembers", "MemberID=" & lFormat)
                                sString = sString & "<font style='font-size:8pt'>Sublayout:" & sMemberName
                                sString = sString & IIf(mbDebug, " (" & CStr(lFormat) & ")", "")
                                sString = sString & "</font>"
                            End If
                            sString = sString & gsGetSectionHTML(moClientInfo, lFormat, gsCStr(mlCurrFormID), "false")
                            mnMemberTypeID = lMemberTypeID
                            msCurrMemberID = sMemberID
                            mdCalculatedMaxOffsetHeight = 0

                            msGetDataCodeData = sString
                        Case Else
                            'Kann folgendes sein:
                            'lBody Datafield oder Kopfdatenfeld. (Kopfdatenfeld ist immer das letzte gedruckte). 
                            If mbPositionsRunning Then
                                ' Position fields are tried first while positions are running. An
                                ' empty value falls back to the order header only when the
                                ' position has no such property at all, so an existing but empty
                                ' position field stays empty. Codes written exactly as Name1 or
                                ' Name2 do not fall back. Example: "OrderNumber" is not a position
                                ' property, so it is read from oDynOrderMember.
                                msGetDataCodeData = msAddNodeProp(sDataCode, oCurrOrderPos, lFormat)
                                If msGetDataCodeData = "" Then
                                    If sDataCode <> "Name1" And sDataCode <> "Name2" Then
                                        If Not oCurrOrderPos.bPropExists(sDataCode) Then
                                            msGetDataCodeData = msAddNodeProp(sDataCode, oDynOrderMember, lFormat)
                                        End If
                                    End If
                                End If
                            Else
                                ' Once the position run has ended, every unmatched code is an
                                ' order header field.
                                msGetDataCodeData = msAddNodeProp(sDataCode, oDynOrderMember, lFormat)
                            End If
                    End Select
                    '########################################################################
                    'Reporting
                    '########################################################################
                Case wfDesignModeEnum.Report, wfDesignModeEnum.DataView, wfDesignModeEnum.Query
                    ' Codes for report, data-view and query printing, which read mainly from
                    ' moBodyRs.
                    Select Case UCase(sDataCode)
                        'Achtung: Beim Drucken aus dem Print Designer liegt die oDynOrderMember auch in den Reports vor!
                        Case "PRINTINFOTEXT"
                            ' Same client value as in order mode.
                            Dim sPrintInfoText As String = gsCStr(gvntGetClientValue(moClientInfo, "PrintVariants_PrintInfoText"))
                            If sPrintInfoText <> "" Then
                                msGetDataCodeData = sPrintInfoText
                            End If
                        Case "REGROUP"
                            Try
                                ' A non-numeric second element is treated as a field name and
                                ' converted to its column index; a numeric element keeps the
                                ' already parsed format. Regrouping happens only when
                                ' AbsolutePosition is 0, so later rows do not regroup again. A
                                ' third element is passed through as an extra argument. Any error,
                                ' such as an unknown field, is swallowed and nothing is printed.
                                If Not IsNumeric(vaDataCode(1)) Then
                                    lFormat = moBodyRs.Fields(vaDataCode(1)).Index
                                End If
                                If moBodyRs.AbsolutePosition = 0 Then
                                    If vaDataCode.Length > 2 Then
                                        gbReGroupRs(moBodyRs, lFormat, vaDataCode(2))
                                    Else
                                        gbReGroupRs(moBodyRs, lFormat)
                                    End If
                                End If
                            Catch e As Exception
                                'ERROR If recordset does not contain the field. Reporting wants to select a field that doesn't exists
                            End Try
                        Case "REORDER"
                            Try
                                ' Same field resolution and position check as REGROUP, calling
                                ' gbReOrderRs without an extra argument.
                                If Not IsNumeric(vaDataCode(1)) Then
                                    lFormat = moBodyRs.Fields(vaDataCode(1)).Index
                                End If
                                If moBodyRs.AbsolutePosition = 0 Then
                                    gbReOrderRs(moBodyRs, lFormat)
                                End If
                            Catch e As Exception
                                'ERROR If recordset does not contain the field. Reporting wants to select a field that doesn't exists
                            End Try

                        Case "REPORTCAPTION"
                            Try
                                ' The caption and the selection header come from the data
                                ' component and from gsGetPrintInfoHeader using msReportParams. A
                                ' failure leaves the result empty.
                                msGetDataCodeData = moDataComponent.gsGetRptCaption(moClientInfo, msReportParams)
                            Catch ex As Exception
                            End Try
                        Case "REPORTSELECTION"
                            Try
                                msGetDataCodeData = gsGetPrintInfoHeader(moClientInfo, msReportParams)
                            Catch ex As Exception
                            End Try
                        Case "MAKEPAGEBREAKBEFORE"
                            ' Only sets the flag; nothing is printed.
                            mbReportDataCodePB = True
                        Case "REPORTPARAMS", "TEMPLATEFORMPARAMS"
                            Dim oDoc As New Sys.Xml.XmlDocument, oChildNode As Sys.Xml.XmlNode
                            Try
                                ' The client value named by the code holds XML whose DlgParams
                                ' children are the parameters. Format 0 prints all of them as a
                                ' two-column table of node name and text. Format n prints only the
                                ' text of the n-th child, counting from 1, so "REPORTPARAMS,2"
                                ' prints the second parameter. If the XML cannot be parsed or
                                ' DlgParams is missing, the raw client value is printed instead.
                                oDoc.loadXML(gsGetClientValue(moClientInfo, sDataCode))
                                If lFormat = 0 Then msGetDataCodeData = "<TABLE>"

                                For Each oChildNode In oDoc.selectSingleNode("//DlgParams").childNodes
                                    lTempReportID += 1
                                    If lTempReportID = lFormat Or lFormat = 0 Then
                                        If lFormat = 0 Then
                                            msGetDataCodeData = msGetDataCodeData & "<TR><TD>" & oChildNode.nodeName & "</TD><TD>" & oChildNode.text & "</TR>"
                                        Else
                                            msGetDataCodeData = msGetDataCodeData & oChildNode.text
                                        End If
                                    End If
                                Next
                                If lFormat = 0 Then msGetDataCodeData = msGetDataCodeData & "</TABLE>"
                            Catch e As Exception
                                msGetDataCodeData = gsGetClientValue(moClientInfo, sDataCode)
                            End Try


                        Case "REPORTPARAM"
                            Dim oDoc As New Sys.Xml.XmlDocument, oChildNode As Sys.Xml.XmlNode
                            Try
                                msGetDataCodeData = ""
                                ' Looks up one parameter by node name, taken from the second
                                ' element of the code, anywhere in the ReportParams XML. A missing
                                ' node or unparsable XML prints nothing. Example:
                                ' "REPORTPARAM,DateFrom" prints the text of the first DateFrom
                                ' element.
                                oDoc.loadXML(gsGetClientValue(moClientInfo, "ReportParams"))
                                oChildNode = oDoc.selectSingleNode("//" & vaDataCode(1))
                                If Not oChildNode Is Nothing Then
                                    msGetDataCodeData = oChildNode.text
                                End If
                            Catch e As Exception
                            End Try

                        Case "TEMPLATEFORMPARAM"
                            Dim oDoc As New Sys.Xml.XmlDocument, oChildNode As Sys.Xml.XmlNode
                            Try
                                msGetDataCodeData = ""
                                ' Same lookup against the TemplateFormParams client value.
                                oDoc.loadXML(gsGetClientValue(moClientInfo, "TemplateFormParams"))
                                oChildNode = oDoc.selectSingleNode("//" & vaDataCode(1))
                                If Not oChildNode Is Nothing Then
                                    msGetDataCodeData = oChildNode.text
                                End If
                            Catch e As Exception
                            End Try

                        Case "COUNTER"
                            ' Shares mlDataCodeCounter with the order-mode COUNTER.
                            mlDataCodeCounter = mlDataCodeCounter + 1
                            msGetDataCodeData = Format(mlDataCodeCounter, gsCharToString("0", lFormat))
                        Case "MOVENEXT"
                            ' The move codes step moBodyRs and print nothing. The EOF and BOF
                            ' checks keep the cursor from moving past either end.
                            If Not moBodyRs.EOF Then
                                moBodyRs.MoveNext()
                            End If
                        Case "MOVEPREVIOUS"
                            If Not moBodyRs.BOF Then
                                moBodyRs.MovePrevious()
                            End If
                        Case "MOVEFIRST"
                            If Not moBodyRs.BOF Then
                                moBodyRs.MoveFirst()
                            End If
                        Case "MOVELAST"
                            If Not moBodyRs.EOF Then
                                moBodyRs.MoveLast()
                            End If
                        Case "DOCUMENTPUB"
                            Dim lDoc As Integer
                            ' The document codes are also available here and read oCurrOrderPos
                            ' exactly as in order mode.
                            lDoc = oCurrOrderPos.lProp("PosDocument")
                            If lDoc > 0 Then
                                sHref = msCurrentDatabase
                                sHref = gsEncryptString(sHref)
                                sHref = msWebPageRoot & "/customupload/" & sHref & "/" & gsGetDBValue(moClientInfo, "DocumentPath", "tdDocuments", "DocumentID=" & lDoc)
                                msGetDataCodeData = "<IMG style='height:" & msPosDocumentHeight & "cm' SRC='" & sHref & "'>"
                            Else
                                msGetDataCodeData = ""
                            End If
                        Case "DOCUMENT"
                            Dim lDoc As Integer
                            lDoc = oCurrOrderPos.lProp("PosDocument")
                            If lDoc > 0 Then
                                sHref = gsGetDocumentLink(moClientInfo, False, lDoc)
                                msGetDataCodeData = "<IMG style='height:" & msPosDocumentHeight & "cm' SRC='" & sHref & "'>"
                            Else
                                msGetDataCodeData = ""
                            End If
                        Case "ACTPAGE"
                            msGetDataCodeData = gsCStr(mnPageCounter)
                        Case "MAXPAGES"
                            msGetDataCodeData = "$MAXPAGES$"
                        Case "RPTGROUPFOOTER"
                            ' Prints the group footer when the current row is the last of its
                            ' group. The group field name is resolved once and cached in
                            ' msRptGroupName, and the current group value is taken from the row
                            ' when it is not yet known.
                            If msRptGroupName = "" Then
                                msRptGroupName = msGetGroupFieldName()
                            End If
                            If msRptGroupName <> "" Then
                                If msRptGroupValue = "" Then
                                    msRptGroupValue = moBodyRs.Fields(msRptGroupName).sValue
                                End If
                                ' To see the next row's group value, the cursor moves forward, the
                                ' value is read, and the cursor moves back. When mbCheckRsEof
                                ' reports the end and the recordset was not at EOF before that
                                ' check, the cursor moves back one row and the next value counts
                                ' as empty.
                                Dim bAtEnd As Boolean = moBodyRs.EOF
                                If mbCheckRsEof(moBodyRs) Then
                                    If Not bAtEnd Then moBodyRs.MovePrevious()
                                    sNewRptGroupValue = ""
                                Else
                                    moBodyRs.MoveNext()
                                    sNewRptGroupValue = gsCStr(moBodyRs.Fields(msRptGroupName).Value)
                                    moBodyRs.MovePrevious()
                                End If
                                ' A different next value closes the group. The group value is
                                ' appended to the report parameters as an RptGroupValue element
                                ' inside DlgParams, and the footer field is requested for it.
                                ' Example: with current group "A", a next row of "B" prints the
                                ' footer for "A", while a next row of "A" prints nothing.
                                If sNewRptGroupValue <> msRptGroupValue Then
                                    'Reset RptGroupName
                                    sNewPageData = Replace(msReportParams, "</DlgParams>", "<RptGroupValue>" & gsXMLEncode(msRptGroupValue) & "</RptGroupValue></DlgParams>")
                                    msGetDataCodeData = msGetGroupFooterField(moClientInfo, moDataComponent, sNewPageData, msRptGroupValue, lFormat)
                                End If
                            End If
                        Case "RPTFOOTER"
                            ' The report footer field is printed only once moBodyRs is at EOF.
                            If moBodyRs.EOF Then
                                msGetDataCodeData = msGetRptFooterField(moClientInfo, moDataComponent, msReportParams, lFormat)
                            End If
                        Case Else
                            ' Any other code is a field reference. It is upper-cased here, which
                            ' the caller also sees through ByRef.
                            sDataCode = UCase(sDataCode)
                            Select Case glDataSourceMode
                                Case wfDesignModeEnum.Reminder
                                    ' In Reminder mode the body field is tried first and the
                                    ' header recordset second. A numeric code prints nothing here.
                                    If Not (moBodyRs.EOF And moHeaderRs.EOF) Then
                                        If Not IsNumeric(sDataCode) Then

                                            If mbCheckRsField(sDataCode, Nothing) Then
                                                oValue = msGetRsValue(sDataCode, Nothing, lFormat)
                                            ElseIf mbCheckRsField(sDataCode, moHeaderRs) Then
                                                oValue = msGetRsValue(sDataCode, moHeaderRs, lFormat)
                                            End If
                                            msGetDataCodeData = msReplaceReportingCodes(gsCStr(oValue))
                                        End If
                                    End If

                                Case Else
                                    ' Codes starting with RPTGROUP act as group headers. When the
                                    ' field's value differs from the stored msRptGroupValue, the
                                    ' group totals string for the new value is printed, and the
                                    ' value and field name are stored. An unchanged value prints
                                    ' nothing, and a DBNull value is treated as an empty string.
                                    If Left(sDataCode, 8) = "RPTGROUP" Then
                                        'Achtung eventuell im Sesstate liegend!
                                        If mbCheckRsField(sDataCode, Nothing) Then
                                            oValue = gsCStr(IIf(IsDBNull(moBodyRs.Fields(sDataCode).Value), "", moBodyRs.Fields(sDataCode).sValue))
                                        End If
                                        If gsCStr(oValue) <> msRptGroupValue Then
                                            'Reset RptGroupName
                                            sNewPageData = Replace(msReportParams, "</DlgParams>", "<RptGroupValue>" & gsXMLEncode(gsCStr(oValue)) & "</RptGroupValue></DlgParams>")
                                            sNewRptGroupValue = moDataComponent.gsGetRptInfoString(moClientInfo, sNewPageData, wfEnumRptInfoStrings.GroupTotals)
                                            msGetDataCodeData = msReplaceReportingCodes(msGetDataCodeData & sNewRptGroupValue)
                                            msRptGroupValue = gsCStr(oValue)
                                            msRptGroupName = sDataCode
                                        Else
                                            msGetDataCodeData = ""
                                        End If

                                    ElseIf Not moBodyRs.EOF Then 'Achtung bei Gruppenkopf und Gruppentitel ist das Recordset auf EOF 
                                        ' Non-numeric codes are field names, read through
                                        ' msGetRsValue with the format. A numeric code selects the
                                        ' field by ordinal and prints DBNull as an empty string;
                                        ' for example, code "3" reads Fields(3). All values pass
                                        ' through msReplaceReportingCodes before printing.
                                        If Not IsNumeric(sDataCode) Then
                                            If mbCheckRsField(sDataCode, Nothing) Then
                                                oValue = msGetRsValue(sDataCode, Nothing, lFormat)
                                            End If
                                            msGetDataCodeData = msReplaceReportingCodes(gsCStr(oValue))
                                        Else
                                            If mbCheckRsField(sDataCode, Nothing) Then
                                                msGetDataCodeData = msReplaceReportingCodes(gsCStr(IIf(IsDBNull(moBodyRs.Fields(CInt(sDataCode)).Value), "", moBodyRs.Fields(CInt(sDataCode)).sValue)))
                                            End If
                                        End If
                                    End If
                            End Select
                    End Select
            End Select
            '------
            'Standard CustomDataCode Interface
            'Insert
            'Replacement
            'Or Supplement
            '------


            'ProcessDataCode Event
            'objectname, eventname, key, param, cancel
            If mbSendDataCodeEvents And glDataSourceMode = wfDesignModeEnum.Order Then
                ' After-event for order printing. The built-in result is placed into the buffer so
                ' handlers can change or replace it, and the current tax entry is passed as well.
                ' It runs only when no before-event handler returned text earlier.
                oEventArgs = New Sys.Tools.Collection
                oEventArgs.Add(lOrderDataType, "lOrderDataType")
                If lOrderDataType = wfEnOderDataType.Sales Then
                    oEventArgs.Add(oSalesOrder, "SalesOrder")
                    oEventArgs.Add(oSalesOrder.Positions(lOrderPosCounter), "SalesOrderPos")
                    oEventArgs.Add(oCurrSalesTax, "CurrSalesTax")
                Else
                    oEventArgs.Add(oPurchaseOrder, "SalesOrder")
                    oEventArgs.Add(oPurchaseOrder.Positions(lOrderPosCounter), "SalesOrderPos")
                    oEventArgs.Add(oPurchaseOrder, "PurchaseOrder")
                    oEventArgs.Add(oPurchaseOrder.Positions(lOrderPosCounter), "PurchaseOrderPos")
                    oEventArgs.Add(oCurrPurchaseTax, "CurrPurchaseTax")
                End If
                oEventArgs.Add(sDataCode, "DataCode")
                oEventArgs.Add(moBodyRs, "BodyRecordset")
                oEventArgs.Add(lFormat, "Format")
                oEventArgs.Add(lFormat, "FormatNumber")
                oCustomdataCodeText.bClear()
                oCustomdataCodeText.bAppend(msGetDataCodeData) 'must be FS
                oEventArgs.Add(oCustomdataCodeText, "fsCustomDataCodeText") 'must be FS
                gbRaiseAfterEventObject(moClientInfo, "wfSysPrintVarTools.DataFunctions", "DecodeDataCode", "", oEventArgs, sCustomData)
                ' Whatever the handler leaves in the buffer becomes the result, including an empty
                ' string.
                msGetDataCodeData = oCustomdataCodeText.sString
                oCustomdataCodeText.bClear()
                oEventArgs = Nothing
            End If
            oCustomdataCodeText = Nothing

        Catch e As Exception
            ' Any failure during decoding is logged with the code as it stands at that point,
            ' already stripped of its format. The method then returns an empty string instead of
            ' raising the error.
            moClientInfo.LogSysEvent("Error decoding DataCode '" & sDataCode & "' in  msGetDataCodeData. " & vbCrLf & e.Message)
            msGetDataCodeData = ""
        End Try

    End Function

End Class
#End If
