' Turns one cell of a print-form layout into an HTML table cell (TD) whose content depends on a
' numeric action code. The cell's stored settings are read once from tdPrintFormsMemberContent as
' a tagged Params string, which supplies width, row height, font height and the clip flag. The
' order-info, tax, payment and address actions read the current order through shared members such
' as oDynOrderMember, oSalesOrder, oPurchaseOrder and lOrderDataType. Several actions also store a
' height estimate in mnLastBlockActionSize, and the end of the method passes each finished cell to
' mbCheckIsMaxFieldText when block calculation is on. Height clipping uses the shared fields
' mdCalculatedMaxOffsetHeight, mbIsPreview and the debug flags.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys

Imports dorrador.BusinessTasks
Imports dorrador.FrontendApp.AspSalesTools
Imports dorrador.FrontendApp.AspPurchaseTools

Partial Public Class DataFunctions


        ''' <summary>
        ''' Builds the TD markup for the cell at nMemberId/nRow/nCol and returns it. nActionID is
        ''' ByRef, so when mbCheckOtherFieldDisplay rejects the cell the caller also sees -1.
        ''' Exactly one branch of the Select Case sets sHTML, and the final block may then measure
        ''' it and reset mnLastBlockActionSize.
        ''' </summary>
        Private Function msGetActionHtml(ByRef oClientInfo As Sys.Data.ClientInfo, ByRef nMemberId As Integer, ByVal nRow As Integer, ByVal nCol As Integer, ByRef nActionID As Integer) As String

            ' Set only when the form is in order data-source mode and stays 0 otherwise, so every
            ' test below for order type 4 is false outside that mode.
            Dim lOrderType As Integer
            Dim sSql As String
            Dim sWhere As String
            ' Holds an underlined, translated caption that the address actions 11 to 14 pass on to
            ' msGetAddressAction as a heading.
            Dim sBlock11 As String
            Dim sPADescription As String
            Dim vCustomerNumber As String
            Dim sFontSize As String
            Dim sFontSizeInclInfo As String
            Dim ColWidth As String
            Dim vTemp As Object
            Dim vPrintPropertyBox As String
            Dim vOrderTypeDesc As String
            Dim sUsrDesc As String
            Dim sOrderInfo As String
            Dim sTaxInfo As String
            Dim sTaxBase As String
            Dim vTaxValue As Object
            Dim sPaymentInfo As String
            Dim sSpotText As String
            Dim sAddress As String = ""
            Dim sHTML As String
            Dim sPropForSentence As String
            Dim sTotalText As String
            Dim sRefCaption As String
            Dim sCalculatedMaxHeight As String
            Dim sActionHeight As String
            Dim sActionBGColor As String
            Dim sActionAlign As String
            Dim sRowHeight As String
            Dim sActionContentHT As String
            ' Per-cell flag from the Params "Clip" tag. It controls the simple DIV wrapper held in
            ' sClipBegin and sClipEnd.
            Dim lGeneralHeightClipping As Boolean
            ' Form-wide flag from mbCheckGeneralHeightClipping. It switches actions 0 and 4 to the
            ' fixed-height DIV and TABLE layout.
            Dim bGeneralHeightClipping As Boolean
            Dim sClipBegin As String
            Dim sClipEnd As String
            Dim sImagePath As String
            Dim sTmpLogoPos As Integer

            ' Only order mode reads the order type. Other data-source modes leave lOrderType at 0.
            If glDataSourceMode = wfDesignModeEnum.Order Then lOrderType = oDynOrderMember.lProp("OrderType")


            ' Filter that picks this cell's single row. The same filter is rebuilt in the actions
            ' that need the ActionText column.
            sSql = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=" & DataTypeFunctions.gsCStr(nRow) & " AND Col=" & DataTypeFunctions.gsCStr(nCol)

            ' The result is a tagged settings string, not a SQL clause. All later gsGetTagValue
            ' calls read ColWidth, RowHeight, Clip and FontHeight from it.
            sWhere = Sys.Data.DataMethods.gsGetDBValueCache(oClientInfo, "Params", "tdPrintFormsMemberContent", sSql)

            ' ColWidth is used as a percentage in sActionHeight, and as a raw number in the
            ' clipped layouts.
            ColWidth = ToolFunctions.gsGetTagValue(sWhere, "ColWidth")

            ' A width containing "+" is passed through mdGetSpanSumValue and converted back to a
            ' string, so the style receives one number instead of an expression.
            If StringFunctions.InStr(1, ColWidth, "+", True) > 0 Then
                ColWidth = DataTypeFunctions.gsCStr(ToolFunctions.mdGetSpanSumValue(ColWidth))
            End If

            ' Row height gets the same "+" handling as the width, so later Val and gcCCur
            ' conversions see a plain number.
            sRowHeight = ToolFunctions.gsGetTagValue(sWhere, "RowHeight")
            If StringFunctions.InStr(1, sRowHeight, "+", True) > 0 Then
                sRowHeight = DataTypeFunctions.gsCStr(ToolFunctions.mdGetSpanSumValue(sRowHeight))
            End If

            ' Shared style fragment for every TD. For example, RowHeight 2.5 and ColWidth 40 give
            ' " Style='HEIGHT:2.5cm;WIDTH:40%;' ", which ends with a closing quote and a space
            ' that action 0 relies on.
            sActionHeight = " Style='HEIGHT:" & sRowHeight & "cm;WIDTH:" & ColWidth & "%;' "

            ' When the other-field display check fails, the action becomes -1. That value matches
            ' no Case, so the cell renders empty, and it is also kept out of the block measurement
            ' at the end.
            If Not (mbCheckOtherFieldDisplay(sWhere)) Then
                nActionID = -1
            End If

            ' Every string used by the branches starts empty, so a branch that skips a lookup
            ' concatenates "" rather than Nothing.
            sOrderInfo = ""
            sFontSize = ""
            sImagePath = ""
            vOrderTypeDesc = ""
            vPrintPropertyBox = ""
            sTotalText = ""
            sPropForSentence = ""
            sFontSizeInclInfo = ""
            sUsrDesc = ""
            vTemp = Nothing
            vCustomerNumber = ""
            sTaxInfo = ""
            sTaxBase = ""
            vTaxValue = Nothing
            sPaymentInfo = ""
            sSpotText = ""
            sBlock11 = ""
            sRefCaption = ""
            sClipBegin = ""
            sClipEnd = ""
            sActionContentHT = ""

            ' In edit mode the cell gets a tooltip and a double-click handler that opens the field
            ' editor for this member, row and column. The attributes are inserted only in the
            ' height-clipped layout of action 0.
            If bEditMode Then
                sActionContentHT = " title='" & Dictionary.gsTranslate(oClientInfo, "Doppelklick zum Bearbeiten") & "' " &
                " ondblclick='mPrintVariantsEditField(" & nMemberId & "," & nRow & "," & nCol & ")' " &
                " onMouseOver='this.style.border=""1px outset""' onMouseOut='this.style.border=""""' "
            End If

            ' The form-wide clipping flag is looked up by the numeric form id converted from
            ' msFormID.
            bGeneralHeightClipping = mbCheckGeneralHeightClipping(oClientInfo, DataTypeFunctions.glCInt(msFormID))
            lGeneralHeightClipping = DataTypeFunctions.gbCBool(ToolFunctions.gsGetTagValue(sWhere, "Clip"))

            ' When the cell's own Clip tag is set, later content is wrapped in a DIV that hides
            ' overflow. A row height of 0 uses 1px instead of "0cm", so the DIV still has a
            ' height.
            If lGeneralHeightClipping Then
                sClipBegin = "<DIV style='overflow:hidden;width:100%;height:" & _
                                    BasicFunctions.IIf(DataTypeFunctions.gcCCur(sRowHeight) = 0, "1px", sRowHeight & "cm") & _
                                    "' >"
                sClipEnd = "</DIV>"
            Else

            End If
            ' The action code selects what the cell shows. Codes 0, 1, 2 and 3 are document text,
            ' today's date, the current date and time, and the logo; 4 to 15 are order boxes and
            ' addresses; anything else, including -1, yields an empty TD.
            Select Case nActionID
                Case 0 ' oDocument
                    ' The font size comes from the cell's FontHeight tag and falls back to the
                    ' form's standard size when that tag is empty.
                    sFontSize = ToolFunctions.gsGetTagValue(sWhere, "FontHeight")
                    If sFontSize = "" Then sFontSize = msFormSTDFontSize
                    ' The fragment ends with "' ". This closes the style attribute that was left
                    ' open when the last two characters were cut from sActionHeight below.
                    sFontSize = " FONT-SIZE:" & sFontSize & "pt;' "

                    sSql = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=" & DataTypeFunctions.gsCStr(nRow) & " AND Col=" & DataTypeFunctions.gsCStr(nCol)
                    ' The free text stored for this cell is the content of action 0.
                    sOrderInfo = Sys.Data.DataMethods.gsGetDBValueCache(oClientInfo, "ActionText", "tdPrintFormsMemberContent", sSql)

                    ' Text containing the "$Doc," marker is expanded by msFillDocuments before
                    ' rendering. Text without the marker is used unchanged.
                    If StringFunctions.InStr(1, sOrderInfo, "$Doc,", False) > 0 Then
                        sOrderInfo = msFillDocuments(oClientInfo, sOrderInfo)
                    End If
                    If StringFunctions.InStr(1, sOrderInfo, "&nbsp;", True) > 0 Then

                    End If
                    ' Left(..., Len - 2) removes the trailing "' " from sActionHeight, so the
                    ' style attribute stays open and the font size joins it. "...WIDTH:40%;" + "
                    ' FONT-SIZE:9pt;' " gives a single valid style attribute.
                    sHTML = "<TD " & StringFunctions.Left(sActionHeight, StringFunctions.Len(sActionHeight) - 2) & sFontSize & _
                            gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & _
                            ">" & sClipBegin & sOrderInfo & sClipEnd & "</TD>"

                    ' With form-wide clipping the plain cell built above is replaced entirely by a
                    ' fixed-height layout.
                    If bGeneralHeightClipping Then


                        ' When no offset height has been accumulated, the DIV height is the row
                        ' height, or 1px if the row height is 0 or not a number.
                        If DataTypeFunctions.gcCCur(mdCalculatedMaxOffsetHeight) = 0 Then
                            If DataTypeFunctions.Val(sRowHeight) > 0 Then
                                sCalculatedMaxHeight = DataTypeFunctions.Str(DataTypeFunctions.Val(sRowHeight)) & "cm"
                            Else
                                sCalculatedMaxHeight = "1px"
                            End If
                        Else
                            ' In preview the height gets an extra 8 percent. Offset 4 plus row
                            ' height 1 gives 5, and 5 + 0.4 = 5.4cm in preview, but 5cm otherwise.
                            If mbIsPreview Then
                                Dim nPreviewHeight As Double = 0
                                nPreviewHeight = mdCalculatedMaxOffsetHeight + DataTypeFunctions.Val(sRowHeight)
                                nPreviewHeight = nPreviewHeight + ((nPreviewHeight * 8) / 100)

                                sCalculatedMaxHeight = DataTypeFunctions.Str(nPreviewHeight) & "cm"
                            Else
                                sCalculatedMaxHeight = DataTypeFunctions.Str(mdCalculatedMaxOffsetHeight + DataTypeFunctions.Val(sRowHeight)) & "cm"
                            End If
                        End If

                        sActionBGColor = gsGetActionBGColor(nMemberId, nRow, nCol, nActionID)
                        sActionAlign = gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID)
                        ' Prefixing "PADDING:" with "1" makes each padding declaration an unknown
                        ' CSS property, so browsers ignore the padding inside the clipped layout.
                        sActionAlign = StringFunctions.Replace(sActionAlign, "PADDING:", "1PADDING:", True)

                        ' The outer TD carries the size and alignment, the inner DIV fixes the
                        ' height and hides overflow, and the nested table fills the DIV so that
                        ' gsGetDivAlign can position the text. In debug mode a yellow border and
                        ' the computed height are shown.
                        sHTML = "<TD " & sActionContentHT & _
                                 BasicFunctions.IIf(mbDebug Or mbCustomDebug, " style='border:1px solid yellow' ", "") & _
                                 sActionHeight & sActionAlign & "><DIV  style='1background-color:yellow;overflow:hidden;width:100%;" _
                                & ColWidth & "cm;height:" & sCalculatedMaxHeight & "' " & sActionBGColor & _
                                "><TABLE height=100% width=100% CELLSPACING='0' CELLPADDING='0'  " & msFormFontFamily & msFormSTDFontSize & _
                                " ><TR><TD " & sActionBGColor & gsGetDivAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & _
                                BasicFunctions.IIf(mbDebug Or mbCustomDebug, "<font style='font-size:7px'>(" & mdCalculatedMaxOffsetHeight + DataTypeFunctions.Val(sRowHeight) & ")</font>", "") & _
                                sOrderInfo & "</TD></TR></TABLE></DIV></TD>"

                    End If

                Case 1
                    ' Action 1 renders today's date with no time part.
                    sHTML = "<TD " & sActionHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & DataTypeFunctions.gsCStr(Date.Today) & "</TD>"
                Case 2
                    ' Action 2 renders the current date and time.
                    sHTML = "<TD " & sActionHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & DataTypeFunctions.gsCStr(Date.Now) & "</TD>"
                Case 3 'oLogo
                    ' The opening tag is left unclosed, so an align attribute can still be added
                    ' before ">".
                    sHTML = "<TD  " & sActionHeight
                    ' An empty LogoPath property yields an empty but sized cell.
                    sImagePath = GeneralProperties.gsGetGeneralProperty(oClientInfo, "LogoPath", "")
                    If sImagePath <> "" Then
                        ' The logo URL is built from the web root, the CustomUpload folder, the
                        ' current database name and the configured relative path.
                        sImagePath = msWebPageRoot & "/CustomUpload/" & oClientInfo.oClientProperties.sCurrentDatabase(True) & "/" & sImagePath
                        sTmpLogoPos = GeneralProperties.glGetGeneralProperty(oClientInfo, "LogoPosition", 0)
                        ' LogoPosition 0 centres the image, 1 aligns it left and 2 aligns it
                        ' right. Any other value adds no align attribute.
                        If sTmpLogoPos = 0 Then
                            sHTML = sHTML & " align=""center"" "
                        ElseIf sTmpLogoPos = 1 Then
                            sHTML = sHTML & " align=""left"" "
                        ElseIf sTmpLogoPos = 2 Then
                            sHTML = sHTML & " align=""right"" "
                        End If

                        sHTML = sHTML & ">"
                        sHTML = sHTML & "<img src='" & sImagePath & "'>"

                        sHTML = sHTML & "</TD>"
                    Else
                        sHTML = sHTML & ">"
                        sHTML = sHTML & "</TD>"
                    End If

                    ' Height estimate for the logo block. It is consumed by the block calculation
                    ' at the end of this method.
                    mnLastBlockActionSize = 2

                Case 4 ' oCAdress
                    ' Action 4 always renders the customer address.
                    sAddress = msGetAddressAction("Customer", sWhere)
                    mnLastBlockActionSize = 3

                    If bGeneralHeightClipping Then


                        ' The height rule here differs from action 0. When an offset exists, the
                        ' height is the fixed block size of 3, not the offset plus the row height.
                        If DataTypeFunctions.gcCCur(mdCalculatedMaxOffsetHeight) = 0 Then
                            If DataTypeFunctions.Val(sRowHeight) > 0 Then
                                sCalculatedMaxHeight = DataTypeFunctions.Str(DataTypeFunctions.Val(sRowHeight)) & "cm"
                            Else
                                sCalculatedMaxHeight = "1px"
                            End If
                        Else
                            If mbIsPreview Then
                                Dim nPreviewHeight As Double = 0
                                ' Preview takes mnLastBlockActionSize (3 at this point) and adds 8
                                ' percent, so 3 becomes 3.24cm. Non-preview uses 3cm.
                                nPreviewHeight = mnLastBlockActionSize
                                nPreviewHeight = nPreviewHeight + ((nPreviewHeight * 8) / 100)

                                sCalculatedMaxHeight = DataTypeFunctions.Str(nPreviewHeight) & "cm"
                            Else
                                sCalculatedMaxHeight = DataTypeFunctions.Str(mnLastBlockActionSize) & "cm"
                            End If
                        End If

                        sActionBGColor = gsGetActionBGColor(nMemberId, nRow, nCol, nActionID)
                        sActionAlign = gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID)
                        sActionAlign = StringFunctions.Replace(sActionAlign, "PADDING:", "1PADDING:", True)

                        sHTML = "<TD " & _
                                 BasicFunctions.IIf(mbDebug Or mbCustomDebug, " style='border:1px solid yellow' ", "") & _
                                 sActionHeight & sActionAlign & "><DIV  style='1background-color:yellow;overflow:hidden;width:100%;" _
                                & ColWidth & "cm;height:" & sCalculatedMaxHeight & "' " & sActionBGColor & _
                                "><TABLE height=100% width=100% CELLSPACING='0' CELLPADDING='0'  " & msFormFontFamily & msFormSTDFontSize & _
                                " ><TR><TD " & sActionBGColor & gsGetDivAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & _
                                BasicFunctions.IIf(mbDebug Or mbCustomDebug, "<font style='font-size:7px'>(" & sCalculatedMaxHeight & ")</font>", "") & _
                                sAddress & "</TD></TR></TABLE></DIV></TD>"

                        ' After the clipped address the accumulated offset is cleared, so the next
                        ' clipped cell sizes itself from its own row height unless a new offset is
                        ' set.
                        mdCalculatedMaxOffsetHeight = 0
                    Else
                        ' Without form-wide clipping the address goes into a plain sized TD.
                        sHTML = "<TD " & sActionHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sAddress & "</TD>"
                    End If

                Case 5 'oOrderInfo
                    ' Base height estimate for the order-info box. Each optional row added below
                    ' increases it.
                    mnLastBlockActionSize = 3

                    sFontSizeInclInfo = ToolFunctions.gsGetTagValue(sWhere, "FontHeight")
                    ' The info rows default to 10pt when FontHeight is empty. The title row and
                    ' the footer line keep their own fixed sizes.
                    If sFontSizeInclInfo = "" Then sFontSizeInclInfo = "10"
                    sFontSizeInclInfo = " Style='FONT-SIZE: " & sFontSizeInclInfo & "pt;'"

                    ' The order's language drives every translation inside the box, not the user's
                    ' interface language.
                    sPropForSentence = oDynOrderMember.sProp("Language")
                    vOrderTypeDesc = Dictionary.gsTranslateUserLanguage(oClientInfo, oDynOrderMember.sProp("OrderTypeDesc"), sPropForSentence)

                    vPrintPropertyBox = vOrderTypeDesc
                    sTotalText = Dictionary.gsTranslateUserLanguage(oClientInfo, "Bitte bei allen Rückfragen angeben !", sPropForSentence)

                    ' The "Bearbeiter" row shows the user description looked up from the order's
                    ' UserName.
                    sUsrDesc = User.gsGetUserDesc(oClientInfo, oDynOrderMember.sProp("UserName"))

                    vTemp = Nothing

                    ' The box is a bordered table. A grey, bold, centred title row shows the
                    ' translated order type description across both columns.
                    sOrderInfo = "<TABLE   Style='BORDER-RIGHT:black 1px solid;" &
                                    "BORDER-LEFT:black 1px solid;" &
                                    "BORDER-TOP:black 1px solid;" &
                                    "BORDER-BOTTOM:black 1px solid;' " &
                                    " >"

                    sOrderInfo = sOrderInfo & "<TR  STYLE='" &
                                                "BACKGROUND-COLOR:#cccccc;" &
                                                "FONT1-FAMILY: arial,sans-serif;" &
                                                "TEXT-ALIGN: center;" &
                                                "FONT-WEIGHT: bold;" &
                                                "FONT-SIZE: 12pt;" &
                                                "'>" &
                                            "<TD  width='100%' colspan=2   align='center'>" & vPrintPropertyBox & "</TD></TR>"


                    ' Each data row has two equal columns: a translated label on the left and the
                    ' value on the right.
                    sOrderInfo = sOrderInfo & "<TR " & sFontSizeInclInfo & "><TD width='50%'>" & Dictionary.gsTranslateUserLanguage(oClientInfo, "Belegnummer", sPropForSentence)
                    sOrderInfo = sOrderInfo & "</TD><TD width='50%'>" & msAddNodeProp("OrderNumber", oDynOrderMember)
                    sOrderInfo = sOrderInfo & "</TD></TR>"

                    sOrderInfo = sOrderInfo & "<TR " & sFontSizeInclInfo & "><TD width='50%'>" & Dictionary.gsTranslateUserLanguage(oClientInfo, "Datum", sPropForSentence)
                    sOrderInfo = sOrderInfo & "</TD><TD width='50%'>" & DataTypeFunctions.gsCStr(mdtGetOrderDate(oDynOrderMember))
                    sOrderInfo = sOrderInfo & "</TD></TR>"

                    ' Only purchase orders get a supplier-number row at this point.
                    If lOrderDataType = wfEnOderDataType.Purchase Then
                        sOrderInfo = sOrderInfo & "<TR " & sFontSizeInclInfo & "><TD width='50%'>" & Dictionary.gsTranslateUserLanguage(oClientInfo, "Lieferantennr.", sPropForSentence)
                        sOrderInfo = sOrderInfo & "</TD><TD width='50%'>" & msAddNodeProp("SupplierNumber", oDynOrderMember)
                        sOrderInfo = sOrderInfo & "</TD></TR>"

                    End If
                    Select Case lOrderDataType
                        Case wfEnOderDataType.Sales
                            ' For sales orders the label and value of the number row depend on
                            ' whether the order has a prospect and is order type 4.
                            Dim nProspectID As Integer = oDynOrderMember.lProp("ProspectID")
                            sOrderInfo = sOrderInfo & "<TR " & sFontSizeInclInfo & "><TD width='50%'>"

                            ' A prospect only replaces the customer number when both conditions
                            ' hold. ProspectID 12 on order type 2 still prints the customer
                            ' number.
                            If nProspectID <> 0 And lOrderType = 4 Then
                                vCustomerNumber = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "ProspectNumber", "tdProspects", "ProspectID=" & nProspectID)
                                sOrderInfo = sOrderInfo & Dictionary.gsTranslateUserLanguage(oClientInfo, "Interessent", sPropForSentence)
                                sOrderInfo = sOrderInfo & "</TD><TD width='50%'>" & StringFunctions.Trim(vCustomerNumber)
                            Else
                                sOrderInfo = sOrderInfo & Dictionary.gsTranslateUserLanguage(oClientInfo, "Kundennummer", sPropForSentence)

                                sOrderInfo = sOrderInfo & "</TD><TD width='50%'>"
                                If oDynOrderMember.lProp("InvoiceTo") <> 0 Then
                                    ' Bit 4 of the order type's StateOutput chooses the invoice
                                    ' recipient's customer number over the order's own.
                                    ' StateOutput 6 sets the bit (6 And 4 = 4), while 3 does not
                                    ' and falls through to the order's CustomerNumber.
                                    If (4 And Sys.Data.DataMethods.glGetDBValue(oClientInfo, "StateOutput", "tdSalesOrderTypes", "OrderType=" & lOrderType)) = 4 Then
                                        sOrderInfo = sOrderInfo & Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" & oDynOrderMember.lProp("InvoiceTo"))
                                    Else
                                        sOrderInfo = sOrderInfo & msAddNodeProp("CustomerNumber", oDynOrderMember)
                                    End If
                                Else
                                    sOrderInfo = sOrderInfo & msAddNodeProp("CustomerNumber", oDynOrderMember)
                                End If
                            End If

                            sOrderInfo = sOrderInfo & "</TD></TR>"

                        ' A purchase order shows the reference number as "Unsere Kundennr." only
                        ' when that number is present.
                        Case wfEnOderDataType.Purchase
                            If msAddNodeProp("ReferenceNumber", oDynOrderMember) <> "" Then

                                sOrderInfo = sOrderInfo & "<TR " & sFontSizeInclInfo & "><TD width='50%'>" & Dictionary.gsTranslateUserLanguage(oClientInfo, "Unsere Kundennr.", sPropForSentence)
                                sOrderInfo = sOrderInfo & "</TD><TD width='50%'>" & msAddNodeProp("ReferenceNumber", oDynOrderMember)

                                sOrderInfo = sOrderInfo & "</TD></TR>"
                            End If

                    End Select

                    ' The validity row needs both a non-empty ValidTo and order type 4, and it
                    ' adds 0.5 to the height estimate.
                    If msAddNodeProp("ValidTo", oDynOrderMember, 3) <> "" And lOrderType = 4 Then

                        sOrderInfo = sOrderInfo & "<TR " & sFontSizeInclInfo & "><TD width='50%'>" & Dictionary.gsTranslateUserLanguage(oClientInfo, "Gültig bis", sPropForSentence)
                        sOrderInfo = sOrderInfo & "</TD><TD width='50%'>" & msAddNodeProp("ValidTo", oDynOrderMember, 3)
                        sOrderInfo = sOrderInfo & "</TD></TR>"

                        mnLastBlockActionSize = mnLastBlockActionSize + 0.5

                    End If

                    If msAddNodeProp("ReferenceText", oDynOrderMember) <> "" Then

                        ' The caption of the reference row is configurable and defaults to
                        ' "Betreff" when the property is empty. It is then translated like the
                        ' other labels.
                        sRefCaption = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_ReferenceTextDesc", Nothing)

                        If sRefCaption = "" Then sRefCaption = "Betreff"
                        sOrderInfo = sOrderInfo & "<TR " & sFontSizeInclInfo & "><TD width='50%'>" & Dictionary.gsTranslateUserLanguage(oClientInfo, sRefCaption, sPropForSentence)
                        sOrderInfo = sOrderInfo & "</TD><TD width='50%'>" & msAddNodeProp("ReferenceText", oDynOrderMember)
                        sOrderInfo = sOrderInfo & "</TD></TR>"

                        Dim nAdd As Double = 0

                        ' The reference text can wrap, so its row height is estimated from the
                        ' text with 2.5 passed as the second argument. The estimate never adds
                        ' less than 0.5.
                        nAdd = mnGetTextHeight(msAddNodeProp("ReferenceText", oDynOrderMember), 2.5)

                        If nAdd < 0.5 Then nAdd = 0.5

                        mnLastBlockActionSize = mnLastBlockActionSize + nAdd

                    End If


                    ' A purchase order's own reference order number gets its own row and adds
                    ' another 0.5 to the estimate.
                    If lOrderDataType = wfEnOderDataType.Purchase Then
                        If msAddNodeProp("ReferenceOrderNumber", oDynOrderMember) <> "" Then
                            sOrderInfo = sOrderInfo & "<TR " & sFontSizeInclInfo & "><TD width='50%'>" & Dictionary.gsTranslateUserLanguage(oClientInfo, "Ihr Beleg", sPropForSentence)
                            sOrderInfo = sOrderInfo & "</TD><TD width='50%'>" & msAddNodeProp("ReferenceOrderNumber", oDynOrderMember)

                            sOrderInfo = sOrderInfo & "</TD></TR>"

                            mnLastBlockActionSize = mnLastBlockActionSize + 0.5

                        End If
                    End If

                    sOrderInfo = sOrderInfo & "<TR " & sFontSizeInclInfo & "><TD width='50%'>" & Dictionary.gsTranslateUserLanguage(oClientInfo, "Bearbeiter", sPropForSentence)
                    sOrderInfo = sOrderInfo & "</TD><TD width='50%'>" & sUsrDesc
                    sOrderInfo = sOrderInfo & "</TD></TR>"

                    ' Markup stored in the order member's tmpPrintPropertyBox1 property is
                    ' inserted as-is before the footer line. tmpPrintPropertyBox2 is inserted
                    ' after it, and an empty property inserts nothing.
                    sOrderInfo = sOrderInfo & oDynOrderMember.sProp("tmpPrintPropertyBox1")

                    ' The footer row spans both columns and shows the translated request to quote
                    ' the document on all queries.
                    sOrderInfo = sOrderInfo & "<TR  STYLE='" &
                                        "width:100%; " &
                                        "TEXT-ALIGN: center;" &
                                        "FONT-SIZE: 8pt;" &
                                        "FONT-WEIGHT: bold;" &
                                        "'>" &
                                    "<TD colspan=2 width='100%' align='center'>" & sTotalText & "</TD></TR>"

                    sOrderInfo = sOrderInfo & oDynOrderMember.sProp("tmpPrintPropertyBox2")

                    sOrderInfo = sOrderInfo & "</TABLE>"

                    ' With the cell's Clip tag set, the whole table is wrapped in the
                    ' overflow-hiding DIV.
                    sOrderInfo = sClipBegin & sOrderInfo & sClipEnd

                    sHTML = "<TD " & sActionHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sOrderInfo & "</TD>"

                Case 6 'oTaxInfo
                    sFontSizeInclInfo = ToolFunctions.gsGetTagValue(sWhere, "FontHeight")
                    If sFontSizeInclInfo = "" Then sFontSizeInclInfo = "10"
                    sFontSizeInclInfo = " Style='FONT-SIZE: " & sFontSizeInclInfo & "pt;'"

                    ' PriceType 0 labels the rates as tax added on top ("zzgl."). Any other value
                    ' labels them as tax included ("incl.").
                    If oDynOrderMember.lProp("PriceType") = 0 Then
                        sTaxInfo = Dictionary.gsTranslateUserLanguage(oClientInfo, "zzgl. MwSt", oDynOrderMember.sProp("Language"))
                    Else
                        sTaxInfo = Dictionary.gsTranslateUserLanguage(oClientInfo, "incl. MwSt", oDynOrderMember.sProp("Language"))
                    End If
                    sTaxBase = Dictionary.gsTranslateUserLanguage(oClientInfo, "% aus", oDynOrderMember.sProp("Language"))
                    ' One table row is written for each tax entry of the current order, with
                    ' columns for rate, base and value. An order without tax entries gives an
                    ' empty table.
                    sOrderInfo = "<TABLE>"
                    Select Case lOrderDataType
                        Case wfEnOderDataType.Sales
                            For Each oCurrSalesTax In oSalesOrder.Taxes
                                sOrderInfo = sOrderInfo & "<TR " & sFontSizeInclInfo & " >"
                                ' For rate 19, base 100 and value 19 the row reads the tax label,
                                ' "19" and the "% aus" text, then 100, then 19.
                                sOrderInfo = sOrderInfo & "<TD>" & sTaxInfo & " " & DataTypeFunctions.gsCStr(oCurrSalesTax.cTaxRate) & " " & sTaxBase & "</TD>"
                                sOrderInfo = sOrderInfo & "<TD> " & DataTypeFunctions.gsCStr(oCurrSalesTax.cTaxBase) & "</TD>"
                                sOrderInfo = sOrderInfo & "<TD> " & DataTypeFunctions.gsCStr(oCurrSalesTax.cTaxValue) & "</TD>"
                                sOrderInfo = sOrderInfo & "</TR>"
                            Next
                        Case wfEnOderDataType.Purchase
                            For Each oCurrPurchaseTax In oPurchaseOrder.Taxes
                                sOrderInfo = sOrderInfo & "<TR " & sFontSizeInclInfo & " >"
                                sOrderInfo = sOrderInfo & "<TD>" & sTaxInfo & " " & DataTypeFunctions.gsCStr(oCurrPurchaseTax.cTaxRate) & " " & sTaxBase & "</TD>"
                                sOrderInfo = sOrderInfo & "<TD> " & DataTypeFunctions.gsCStr(oCurrPurchaseTax.cTaxBase) & "</TD>"
                                sOrderInfo = sOrderInfo & "<TD> " & DataTypeFunctions.gsCStr(oCurrPurchaseTax.cTaxValue) & "</TD>"
                                sOrderInfo = sOrderInfo & "</TR>"


                            Next
                    End Select
                    sOrderInfo = sOrderInfo & "</TABLE>"

                    sHTML = "<TD " & sActionHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sOrderInfo & "</TD>"

                Case 7 'oPaymentInfo
                    sFontSizeInclInfo = ToolFunctions.gsGetTagValue(sWhere, "FontHeight")
                    If sFontSizeInclInfo = "" Then sFontSizeInclInfo = "10"
                    sFontSizeInclInfo = " Style='FONT-SIZE: " & sFontSizeInclInfo & "pt;'"
                    ' The payment text comes from the sales or purchase order helper, chosen by
                    ' the order data type, and uses the class-level moClientInfo rather than the
                    ' parameter.
                    Select Case lOrderDataType
                        Case wfEnOderDataType.Sales
                            sPaymentInfo = SalesOrderInfo.gsGetPaymentText(moClientInfo, oSalesOrder)
                        Case wfEnOderDataType.Purchase
                            sPaymentInfo = PurchaseOrderInfo.gsGetPaymentText(moClientInfo, oPurchaseOrder)
                    End Select

                    ' Each "<tr" in the payment text is rewritten to an uppercase TR with the
                    ' cell's font-size style, so the generated rows follow the cell's FontHeight.
                    sPaymentInfo = StringFunctions.Replace(sPaymentInfo, "<tr", "<TR " & sFontSizeInclInfo & " ", False)

                    sHTML = "<TD " & sActionHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sPaymentInfo & "</TD>"

                Case 8 'oSCAddress
                    sFontSizeInclInfo = ToolFunctions.gsGetTagValue(sWhere, "FontHeight")
                    If sFontSizeInclInfo = "" Then sFontSizeInclInfo = "10"
                    sFontSizeInclInfo = "FONT-SIZE: " & sFontSizeInclInfo & "pt;'"
                    sSpotText = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CountryDesc", "tdCountries", "CountryID='" & Strings.Replace(oDynOrderMember.sProp("SACountry"), "'", "''") & "'")

                    ' The delivery address is shown when it is not empty. Otherwise the cell falls
                    ' back to the customer address.
                    If mbCheckAddressesEmpty("Delivery") = False Then
                        sHTML = "<TD " & sActionHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & msGetAddressAction("SA", sWhere) & "</TD>"
                    Else
                        sHTML = "<TD " & sActionHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & msGetAddressAction("Customer", sWhere) & "</TD>"
                    End If

                    mnLastBlockActionSize = 3

            Case 9
                ' Action 9 builds the same bordered info box as action 5 but in a fixed purchase
                ' layout, with no order-type conditions and no height increments.
                sFontSizeInclInfo = ToolFunctions.gsGetTagValue(sWhere, "FontHeight")
                If sFontSizeInclInfo = "" Then sFontSizeInclInfo = "10"
                sFontSizeInclInfo = " Style='FONT-SIZE: " & sFontSizeInclInfo & "pt;'"

                    sPropForSentence = oDynOrderMember.sProp("Language")
                    vOrderTypeDesc = Dictionary.gsTranslateUserLanguage(oClientInfo, oDynOrderMember.sProp("OrderTypeDesc"), sPropForSentence)
                    vPrintPropertyBox = vOrderTypeDesc
                    sTotalText = Dictionary.gsTranslateUserLanguage(oClientInfo, "Bitte bei allen Rückfragen angeben !", sPropForSentence)

                    sUsrDesc = User.gsGetUserDesc(oClientInfo, oDynOrderMember.sProp("UserName"))

                    sOrderInfo = "<TABLE   Style='BORDER-RIGHT:black 1px solid;" &
                                    "BORDER-LEFT:black 1px solid;" &
                                    "BORDER-TOP:black 1px solid;" &
                                    "BORDER-BOTTOM:black 1px solid;' " &
                                    " >"

                    sOrderInfo = sOrderInfo & "<TR  STYLE='" &
                                                "BACKGROUND-COLOR:#cccccc" &
                                                ";FONT1-FAMILY: arial,sans-serif" &
                                                ";TEXT-ALIGN: center" &
                                                ";FONT-WEIGHT: bold" &
                                                ";FONT-SIZE: 12pt" &
                                                ";'>" &
                                            "<TD  width='100%' colspan=2   align='center'>" & vPrintPropertyBox & "</TD></TR>"


                    sOrderInfo = sOrderInfo & "<TR " & sFontSizeInclInfo & "><TD width='50%'>" & Dictionary.gsTranslateUserLanguage(oClientInfo, "Belegnummer", sPropForSentence)
                    sOrderInfo = sOrderInfo & "</TD><TD width='50%'>" & msAddNodeProp("OrderNumber", oDynOrderMember)
                    sOrderInfo = sOrderInfo & "</TD></TR>"

                    sOrderInfo = sOrderInfo & "<TR " & sFontSizeInclInfo & "><TD width='50%'>" & Dictionary.gsTranslateUserLanguage(oClientInfo, "Datum", sPropForSentence)
                    sOrderInfo = sOrderInfo & "</TD><TD width='50%'>" & DataTypeFunctions.gsCStr(mdtGetOrderDate(oDynOrderMember))
                    sOrderInfo = sOrderInfo & "</TD></TR>"

                    ' The supplier-number row is always present here, even when the order has no
                    ' supplier number.
                    sOrderInfo = sOrderInfo & "<TR " & sFontSizeInclInfo & "><TD width='50%'>" & Dictionary.gsTranslateUserLanguage(oClientInfo, "Lieferantennr.", sPropForSentence)
                    sOrderInfo = sOrderInfo & "</TD><TD width='50%'>" & msAddNodeProp("SupplierNumber", oDynOrderMember)
                    sOrderInfo = sOrderInfo & "</TD></TR>"

                    ' Unlike action 5, the validity row depends only on ValidTo being present, not
                    ' on order type 4.
                    If msAddNodeProp("ValidTo", oDynOrderMember, 3) <> "" Then

                        sOrderInfo = sOrderInfo & "<TR " & sFontSizeInclInfo & "><TD width='50%'>" & Dictionary.gsTranslateUserLanguage(oClientInfo, "Gültig bis", sPropForSentence)
                        sOrderInfo = sOrderInfo & "</TD><TD width='50%'>" & msAddNodeProp("ValidTo", oDynOrderMember, 3)
                        sOrderInfo = sOrderInfo & "</TD></TR>"

                    End If

                    If msAddNodeProp("ReferenceNumber", oDynOrderMember) <> "" Then

                        sOrderInfo = sOrderInfo & "<TR " & sFontSizeInclInfo & "><TD width='50%'>" & Dictionary.gsTranslateUserLanguage(oClientInfo, "Unsere Kundennr.", sPropForSentence)
                        sOrderInfo = sOrderInfo & "</TD><TD width='50%'>" & msAddNodeProp("ReferenceNumber", oDynOrderMember)

                        sOrderInfo = sOrderInfo & "</TD></TR>"

                    End If

                    If msAddNodeProp("ReferenceText", oDynOrderMember) <> "" Then
                        ' The reference caption here is always "Betreff". The configurable
                        ' Sales_ReferenceTextDesc property is not read.
                        sOrderInfo = sOrderInfo & "<TR " & sFontSizeInclInfo & "><TD width='50%'>" & Dictionary.gsTranslateUserLanguage(oClientInfo, "Betreff", sPropForSentence)
                        sOrderInfo = sOrderInfo & "</TD><TD width='50%'>" & msAddNodeProp("ReferenceText", oDynOrderMember)
                        sOrderInfo = sOrderInfo & "</TD></TR>"

                    End If

                    sOrderInfo = sOrderInfo & "<TR " & sFontSizeInclInfo & "><TD width='50%'>" & Dictionary.gsTranslateUserLanguage(oClientInfo, "Bearbeiter", sPropForSentence)
                    sOrderInfo = sOrderInfo & "</TD><TD width='50%'>" & sUsrDesc
                    sOrderInfo = sOrderInfo & "</TD></TR>"

                    sOrderInfo = sOrderInfo & "<TR  STYLE='" &
                                        "width:100%; " &
                                        "TEXT-ALIGN: center;" &
                                        "FONT-SIZE: 8pt;" &
                                        "FONT-WEIGHT: bold;" &
                                        "'>" &
                                    "<TD colspan=2 width='100%' align='center'>" & sTotalText & "</TD></TR>"

                    sOrderInfo = sOrderInfo & "</TABLE>"

                    sHTML = "<TD " & sActionHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sOrderInfo & "</TD>"

                    ' The height estimate stays at 3 whichever optional rows were added.
                    mnLastBlockActionSize = 3


            Case 10
                ' Action 10 prefers the purchase address and falls back to the customer address
                ' when that address is empty.
                If mbCheckAddressesEmpty("Purchase") = False Then
                        sAddress = msGetAddressAction("PA", sWhere)
                    Else
                        sAddress = msGetAddressAction("Customer", sWhere)
                    End If
                    sHTML = "<TD " & sActionHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sAddress & "</TD>"

                    mnLastBlockActionSize = 3

                Case 14 'Block_14
                    ' The caption defaults to "Rechnungsanschrift" when the PurchaseAddressCaption
                    ' property is not set.
                    sPADescription = GeneralProperties.gsGetGeneralProperty(oClientInfo, "PurchaseAddressCaption", "Rechnungsanschrift")
                    ' When the ordering-party and purchase addresses differ, the purchase address
                    ' is printed under its underlined caption. Otherwise the cell shows its stored
                    ' text instead.
                    If mbCheckAddressesEqual("Auftraggeber", "Purchase") = False Then
                        sBlock11 = "<u>" & Dictionary.gsTranslateUserLanguage(oClientInfo, sPADescription, oDynOrderMember.sProp("Language")) & "</u>"
                        sAddress = msGetAddressAction("PA", sWhere, sBlock11)

                        sHTML = "<TD " & sActionHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sAddress & "</TD>"

                        mnLastBlockActionSize = 2
                    Else
                        sSql = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=" & DataTypeFunctions.gsCStr(nRow) & " AND Col=" & DataTypeFunctions.gsCStr(nCol)
                        sOrderInfo = Sys.Data.DataMethods.gsGetDBValueCache(oClientInfo, "ActionText", "tdPrintFormsMemberContent", sSql)
                        ' The "Block_14" marker is removed from the stored text. If nothing
                        ' remains, the cell renders as an empty sized TD.
                        sOrderInfo = StringFunctions.Replace(sOrderInfo, "Block_14", "", True)
                        If sOrderInfo <> "" Then
                            sHTML = "<TD " & sActionHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sOrderInfo & "</TD>"

                        Else
                            sHTML = "<TD " & sActionHeight & "></TD>"
                        End If
                    End If
                Case 11 'block_11
                    ' Action 11 prints the customer address under the ordering-party caption only
                    ' when the delivery and ordering-party addresses differ.
                    If mbCheckAddressesEqual("Delivery", "Auftraggeber") = False Then
                        sPADescription = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderAddressCaption", "Auftraggeber")
                        sBlock11 = "<u>" & Dictionary.gsTranslateUserLanguage(oClientInfo, sPADescription, oDynOrderMember.sProp("Language")) & "</u>"
                        sAddress = msGetAddressAction("Customer", sWhere, sBlock11)

                        sHTML = "<TD " & sActionHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sAddress & "</TD>"

                        mnLastBlockActionSize = 2
                    Else
                        sSql = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=" & DataTypeFunctions.gsCStr(nRow) & " AND Col=" & DataTypeFunctions.gsCStr(nCol)
                        sOrderInfo = Sys.Data.DataMethods.gsGetDBValueCache(oClientInfo, "ActionText", "tdPrintFormsMemberContent", sSql)
                        ' In the fallback, the stored text loses its "Block_11" marker and is used
                        ' only if something remains.
                        sOrderInfo = StringFunctions.Replace(sOrderInfo, "Block_11", "", True)
                        If sOrderInfo <> "" Then
                            sHTML = "<TD " & sActionHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sOrderInfo & "</TD>"

                        Else
                            sHTML = "<TD " & sActionHeight & "></TD>"
                        End If
                    End If
                Case 12
                    ' Action 12 compares the ordering-party and purchase addresses, unlike action
                    ' 11, but prints the same captioned customer address when they differ.
                    If mbCheckAddressesEqual("Auftraggeber", "Purchase") = False Then
                        sPADescription = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderAddressCaption", "Auftraggeber")
                        sBlock11 = "<u>" & Dictionary.gsTranslateUserLanguage(oClientInfo, sPADescription, oDynOrderMember.sProp("Language")) & "</u>"
                        sAddress = msGetAddressAction("Customer", sWhere, sBlock11)

                        sHTML = "<TD " & sActionHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sAddress & "</TD>"

                        mnLastBlockActionSize = 2
                    Else
                        sSql = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=" & DataTypeFunctions.gsCStr(nRow) & " AND Col=" & DataTypeFunctions.gsCStr(nCol)
                        sOrderInfo = Sys.Data.DataMethods.gsGetDBValueCache(oClientInfo, "ActionText", "tdPrintFormsMemberContent", sSql)
                        sOrderInfo = StringFunctions.Replace(sOrderInfo, "Block_12", "", True)
                        If sOrderInfo <> "" Then
                            sHTML = "<TD " & sActionHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sOrderInfo & "</TD>"
                        Else
                            sHTML = "<TD " & sActionHeight & "></TD>"
                        End If
                    End If

                Case 13
                    ' The delivery caption defaults to "Lieferanschrift". When the delivery and
                    ' ordering-party addresses differ, the delivery address is printed under it.
                    sPADescription = GeneralProperties.gsGetGeneralProperty(oClientInfo, "DeliveryAddressCaption", "Lieferanschrift")
                    If mbCheckAddressesEqual("Delivery", "Auftraggeber") = False Then
                        sBlock11 = "<u>" & Dictionary.gsTranslateUserLanguage(oClientInfo, sPADescription, oDynOrderMember.sProp("Language")) & "</u>"
                        sAddress = msGetAddressAction("SA", sWhere, sBlock11)

                        sHTML = "<TD " & sActionHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sAddress & "</TD>"

                        mnLastBlockActionSize = 2
                    Else
                        sSql = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=" & DataTypeFunctions.gsCStr(nRow) & " AND Col=" & DataTypeFunctions.gsCStr(nCol)
                        sOrderInfo = Sys.Data.DataMethods.gsGetDBValueCache(oClientInfo, "ActionText", "tdPrintFormsMemberContent", sSql)
                        sOrderInfo = StringFunctions.Replace(sOrderInfo, "Block_13", "", True)


                        ' The fallback text counts as empty when it matches exactly one of two
                        ' innerDiv wrappers with no content. Any other markup, even whitespace
                        ' inside them, is rendered.
                        If (sOrderInfo <> "<DIV id=innerDiv name=""innerDiv""><DIV></DIV></DIV>" And sOrderInfo <> "<DIV id=innerDiv name=""innerDiv""></DIV>") Then
                            sHTML = "<TD " & sActionHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sOrderInfo & "</TD>"

                        Else
                            sHTML = "<TD " & sActionHeight & "></TD>"
                        End If
                    End If
                Case 15
                    ' Action 15 chooses between the purchase and customer address like action 10,
                    ' but passes True as the fifth optional argument of msGetAddressAction.
                    If mbCheckAddressesEmpty("Purchase") = False Then
                        sAddress = msGetAddressAction("PA", sWhere, , , True)
                    Else
                        sAddress = msGetAddressAction("Customer", sWhere, , , True)
                    End If

                    sHTML = "<TD " & sActionHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sAddress & "</TD>"

                    mnLastBlockActionSize = 3



                Case Else
                    ' Covers -1 and any unknown code: a sized TD with no content, background or
                    ' alignment.
                    sHTML = "<TD " & sActionHeight & "></TD>"
            End Select

            ' The finished cell is measured only during block calculation. Actions above 0 always
            ' qualify, while action 0 qualifies only when mbCalcUserText is on; -1 is never
            ' measured.
            If mbPBBlockCalc And (nActionID > 0 Or (mbCalcUserText And nActionID <> -1)) Then
                mbCheckIsMaxFieldText(nMemberId, nRow, nCol, nActionID, sHTML, sWhere)
                ' Resetting the estimate after the check means the next call starts from 0 unless
                ' its own action sets a size.
                mnLastBlockActionSize = 0
            End If

            ' The result is a single TD element, never empty. Even a suppressed or unknown action
            ' returns a sized empty cell.
            msGetActionHtml = sHTML

        End Function

End Class
