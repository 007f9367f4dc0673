' Builds the HTML table rows of print-form members and holds small text helpers for HTML entities,
' document filling and height clipping. msGetHtmlRow reads one member's cells for one row from
' tdPrintFormsMemberContent in column order and turns each cell into HTML through
' msGetPositionField, msGetActionHtml, translation, barcode and text-image filling, and an
' optional FieldCalculated event. It shares state with the rest of the class: it reads flags such
' as mbMakeEmptyHTML, mbSendFieldEvents, mbTranslateText and mbCustomDebug, and it reads the
' current order, position counter and recordsets. It writes mlCurrRow and mlCurrCol before it
' calls the helpers, and it adds each row's height to the running page height through
' mnAddToCurrPageHeight.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Document

Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.BusinessTasks.Purchase.Orders

Partial Public Class DataFunctions

#Region "Variables"

#End Region

    '!!<summary>Changes all html specific characters to entities if necessary</summary>
    '!!<param name="sValue">The value to be converted</param>
    '!!<returns> The converted value if necessary</returns>
    Private Function msHTMLEncode(ByRef sValue As String) As String
        ' The argument is passed ByRef but is never changed. An empty string is returned as it is.
        ' Apostrophes are not encoded, so the result fits text and double-quoted attributes only.
        msHTMLEncode = sValue

        If msHTMLEncode <> "" Then
            ' "&" must be replaced first; otherwise the "&" of entities added by the later
            ' replacements would be encoded again, e.g. "<" would end up as "&amp;lt;".
            msHTMLEncode = Replace(msHTMLEncode, "&", "&amp;")
            msHTMLEncode = Replace(msHTMLEncode, "<", "&lt;")
            msHTMLEncode = Replace(msHTMLEncode, ">", "&gt;")
            msHTMLEncode = Replace(msHTMLEncode, """", "&quot;")
        End If
    End Function

    Private Function msXMLDecode(ByRef sValue As String) As String
        If sValue = "" Then
            msXMLDecode = ""
        Else
            msXMLDecode = sValue
            If msXMLDecode <> "" Then
                msXMLDecode = Replace(msXMLDecode, "&lt;", "<")
                msXMLDecode = Replace(msXMLDecode, "&gt;", ">")
                msXMLDecode = Replace(msXMLDecode, "&apos;", "'")
                msXMLDecode = Replace(msXMLDecode, "&quot;", """")
                ' "&amp;" is decoded last, so text that was encoded twice loses only one level:
                ' "&amp;lt;" is unchanged by the earlier replacements and then becomes "&lt;", not
                ' "<".
                msXMLDecode = Replace(msXMLDecode, "&amp;", "&")
            End If
        End If

    End Function

    '!!<summary>Returns the member as HTML String</summary>
    '!!<param name="nMemberId">The Member to be shown</param>
    '!!<returns>The member as HTML string</returns>
    Private Function msGetHtmlRow(ByRef oClientInfo As ClientInfo, _
                        ByRef nMemberId As Integer, ByRef nRow As Integer) As String
        ' Builds one <TR> for the member and row. The function result is set to "" first and is
        ' only replaced once the row is assembled, so it stays empty when mbMakeEmptyHTML is set
        ' or when an error is logged before assembly.
        Dim oColl As Collection
        Dim sCondition As String = ""
        Dim sSQL As String = ""
        Dim sParams As String = ""
        Dim sHeader As String
        Dim nMemberType As Integer
        Dim sActionText As String = ""
        Dim sData As String = ""
        Dim oField As New FastString()
        Dim bNoCaption As Boolean

        Dim sEvString As String = ""
        Dim sCellHeight As String = ""
        Dim sCellWidth As String
        Dim sCellStyle As String
        Dim sCellColSpan As String
        Dim oRs As Recordset
        msGetHtmlRow = ""
        Try
            ' Starts True and stays True only while every cell with Actionid 100 or more yields
            ' exactly "<TD></TD>". Any cell below 100 clears it. A row with no content records
            ' also stays True, so the row is emitted hidden.
            bNoCaption = True
            If mbMakeEmptyHTML = True Then
                'to speed up search
                msGetHtmlRow = ""
            Else

                'Get popsitions of this member and row
                sCondition = "MemberID=" & gsCStr(nMemberId) & " " _
                                & "AND Row=" & gsCStr(nRow)

                'Generate SQL
                sSQL = "SELECT * FROM tdPrintFormsMemberContent " _
                                & " WHERE    " & sCondition _
                                & " ORDER BY Col "
                'Get Recordset
                oRs = DataMethods.grsGetDBRecordsetDirectCache(oClientInfo, sSQL)

                ' Params is taken from the first cell, the lowest Col. It is reused for the widths
                ' and heights of all action cells and for the row height at the end. If there are
                ' no records, it stays empty.
                If Not oRs.EOF Then
                    sParams = oRs.Fields("Params").sValue
                End If
                ' The current row and column are kept in class state before the helper calls that
                ' follow.
                mlCurrRow = nRow

                ' The member type is looked up once per row and is passed to every
                ' msGetPositionField call.
                nMemberType = glCInt(DataMethods.gsGetDBValueCache(oClientInfo, "MemberTypeID", "tdPrintFormMembers", _
                                                      "MemberID=" & gsCStr(nMemberId)))

                Try
                Do Until oRs.EOF
                    ' Cells with Actionid 100 or more are position fields, which may embed a
                    ' "Block_" reference to another row's action HTML. Lower ids are rendered as
                    ' action cells further down.
                    If oRs.Fields("Actionid").lValue >= 100 Then
                        mlCurrCol = oRs.Fields("Col").lValue
                        Dim sBlockToEval As String
                        sBlockToEval = ""
                        Dim nPosBlockStart As Integer
                        ' Text comparison makes the search case-insensitive. InStr returns a
                        ' 1-based position, or 0 when the text is not found, and 0 counts as False
                        ' in the If below.
                        nPosBlockStart = InStr(1, oRs.Fields("ActionText").sValue, "Block_", CompareMethod.Text)


                        If nPosBlockStart Then
                            ' The two characters after "Block_" hold the block number; for
                            ' "Block_03,1$" this is "03". When that number converts to 0, the cell
                            ' is treated as a plain position field.
                            sBlockToEval = Mid(oRs.Fields("ActionText").sValue, nPosBlockStart + 6, 2)
                            If glCInt(sBlockToEval) = 0 Then
                                sActionText = msGetPositionField(oClientInfo, nMemberId, nMemberType, nRow, oRs.Fields("Col").lValue, oRs.Fields("Actionid").lValue)
                            Else
                                Dim nCol As Integer, nEndOfBlock As Integer
                                Dim sBlockHtml As String
                                Try
                                    ' The number after the comma picks the merge mode, and
                                    ' nEndOfBlock is the position of the "$" that closes the
                                    ' reference. Mode 1 merges the block into the cell text, and
                                    ' any other value replaces the whole cell with the block HTML.
                                    nCol = InStr(nPosBlockStart, oRs.Fields("ActionText").sValue, ",", CompareMethod.Text)
                                    If nCol > 0 Then
                                        nEndOfBlock = InStr(nCol, oRs.Fields("ActionText").sValue, "$", CompareMethod.Text)

                                        Select Case glCInt(Mid(oRs.Fields("ActionText").sValue, nCol + 1))
                                            Case 1

                                                sBlockHtml = msGetActionHtml(oClientInfo, nMemberId, nRow, oRs.Fields("Col").lValue, glCInt(sBlockToEval))

                                                ' A block whose HTML contains "' ></TD>" is treated
                                                ' as empty. The position field is rendered instead,
                                                ' and the span from the character before "Block_"
                                                ' through "$" is removed. For "[Block_03,1$",
                                                ' nPosBlockStart is 2 and nEndOfBlock is 12, so
                                                ' Mid(…, 1, 12) cuts all 12 characters.
                                                If InStr(1, sBlockHtml, "' ></TD>", CompareMethod.Text) > 0 Then
                                                    sActionText = msGetPositionField(oClientInfo, nMemberId, nMemberType, nRow, oRs.Fields("Col").lValue, oRs.Fields("Actionid").lValue)
                                                    sActionText = Replace(sActionText, Mid(oRs.Fields("ActionText").sValue, nPosBlockStart - 1, nEndOfBlock - nPosBlockStart + 2), "", True)
                                                Else
                                                    ' Params is read again for this member and row so
                                                    ' that the wrapping cell can take its ColWidth and
                                                    ' RowHeight.
                                                    sParams = DataMethods.gsGetDBValueCache(oClientInfo, "Params", "tdPrintFormsMemberContent", sCondition)
                                                    sCellWidth = ToolFunctions.gsGetTagValue(sParams, "ColWidth")
                                                    sCellHeight = ToolFunctions.gsGetTagValue(sParams, "RowHeight")

                                                    sCellStyle = " Style='HEIGHT:" & sCellHeight & "cm;WIDTH:" & sCellWidth & "%;' "

                                                    sHeader = "<TD " & sCellStyle & gsGetActionBGColor(nMemberId, nRow, oRs.Fields("Col").lValue, oRs.Fields("Actionid").lValue) _
                                                                    & gsGetActionAlign(oClientInfo, nMemberId, nRow, oRs.Fields("Col").lValue, oRs.Fields("Actionid").lValue) _
                                                                    & ">"

                                                    sCellColSpan = "</TD>"

                                                    ' Block HTML that is itself a cell is wrapped in a
                                                    ' nested table inside a new styled cell. Other HTML
                                                    ' is inserted directly. Either way, the replaced
                                                    ' span runs from "Block_" up to, but not including,
                                                    ' the "$".
                                                    If Left(sBlockHtml, 3) = "<TD" Then
                                                        sActionText = sHeader & Replace(oRs.Fields("ActionText").sValue, Mid(oRs.Fields("ActionText").sValue, nPosBlockStart, nEndOfBlock - nPosBlockStart), "<TABLE><TR>" & sBlockHtml & "</TR></TABLE>", True) & sCellColSpan
                                                    Else
                                                        sActionText = Replace(oRs.Fields("ActionText").sValue, Mid(oRs.Fields("ActionText").sValue, nPosBlockStart, nEndOfBlock - nPosBlockStart), sBlockHtml, True)
                                                    End If

                                                End If
                                            Case Else
                                                sActionText = msGetActionHtml(oClientInfo, nMemberId, nRow, oRs.Fields("Col").lValue, glCInt(sBlockToEval))
                                        End Select
                                    Else
                                        ' With no comma there is no mode, and the cell becomes the
                                        ' block HTML alone.
                                        sActionText = msGetActionHtml(oClientInfo, nMemberId, nRow, oRs.Fields("Col").lValue, glCInt(sBlockToEval))
                                    End If

                                Catch ex As Exception
                                    ' Any error while parsing the reference falls back to the
                                    ' block HTML alone, so the cell is still rendered.
                                    sActionText = msGetActionHtml(oClientInfo, nMemberId, nRow, oRs.Fields("Col").lValue, glCInt(sBlockToEval))
                                End Try
                            End If
                        Else
                            sActionText = msGetPositionField(oClientInfo, nMemberId, nMemberType, nRow, oRs.Fields("Col").lValue, oRs.Fields("Actionid").lValue)
                        End If

                        ' Event handlers get the context by key and can rewrite the cell through
                        ' the FastString stored as "fsCustomFieldText". Its text is read back
                        ' after the event. Purchase orders are stored under the "SalesOrder" keys
                        ' too, so handlers use one set of keys.
                        If mbSendFieldEvents = True Then
                            oColl = New Collection
                            If glDataSourceMode = wfDesignModeEnum.Order Then
                                If lOrderDataType = wfEnOderDataType.Sales Then
                                    oColl.Add(oSalesOrder, "SalesOrder")
                                    oColl.Add(oSalesOrder.Positions.oItem(lOrderPosCounter), "SalesOrderPos")
                                Else
                                    oColl.Add(oPurchaseOrder, "SalesOrder")
                                    oColl.Add(oPurchaseOrder.Positions.oItem(lOrderPosCounter), "SalesOrderPos")
                                End If
                            Else
                                oColl.Add(moBodyRs, "BodyRecordset")
                                oColl.Add(moBodyRs, "BodyRs")
                            End If

                            oColl.Add(nRow, "Row")
                            oColl.Add(oRs.Fields("Col"), "Col")
                            oColl.Add(oRs.Fields("Actionid"), "ActionID")
                            oColl.Add(nMemberId, "MemberID")
                            oField.bClear()
                            oField.bAppend(sActionText)
                            oColl.Add(oField, "fsCustomFieldText")
                            SysEvents.gbRaiseAfterEventObject(oClientInfo, "wfSysPrintVarTools.DataFunctions", "FieldCalculated", "", oColl, sEvString)
                            sActionText = oField.sString
                            oField.bClear()
                            ' The empty-cell check runs on the text after the event, so a handler
                            ' that fills a cell makes the row visible.
                            If bNoCaption And sActionText = "<TD></TD>" Then
                                bNoCaption = True
                            Else
                                bNoCaption = False
                            End If
                            sData = sData & sActionText

                            oColl = Nothing
                        Else
                            If bNoCaption And sActionText = "<TD></TD>" Then
                                bNoCaption = True
                            Else
                                bNoCaption = False
                            End If
                            sData = sData & sActionText
                        End If
                    Else
                        ' Action cells always make the row visible, whatever HTML they produce.
                        bNoCaption = False
                        sActionText = msGetActionHtml(oClientInfo, nMemberId, nRow, oRs.Fields("Col").lValue, oRs.Fields("Actionid").lValue)

                        Dim sColWidth As String
                        Dim sRowHeight As String
                        Dim sEvTag As String
                        Dim sRowSpan As String
                        Dim sColSpan As String
                        sColWidth = ""
                        sRowHeight = ""
                        sEvTag = ""
                        sRowSpan = ""
                        sColSpan = ""

                        ' These values come from the first cell's Params, not from this cell's own
                        ' record.
                        sColWidth = ToolFunctions.gsGetTagValue(sParams, "ColWidth")
                        sRowHeight = ToolFunctions.gsGetTagValue(sParams, "RowHeight")
                        sRowSpan = ToolFunctions.gsGetTagValue(sParams, "RowSpan")

                        sEvTag = " Style='HEIGHT:" & sRowHeight & "cm;WIDTH:" & sColWidth & "%;' "
                        ' Only an action cell that is exactly empty and carries this style is
                        ' rebuilt with ROWSPAN from Params and the value held in sColSpan.
                        If sActionText = "<TD " & sEvTag & "></TD>" Then
                            sActionText = "<TD " & sEvTag & " ROWSPAN=" & sRowSpan & "  COLSPAN=" & sColSpan & " ></td>"
                        End If

                        ' The language follows the data source: the order member's "Language"
                        ' property, the reminder header's Language field, or "" for other modes. A
                        ' reminder header without that field raises an error, which is caught, so
                        ' the text stays untranslated.
                        If mbTranslateText = True Then
                            If glDataSourceMode = wfDesignModeEnum.Order Then
                                sActionText = ToolFunctions.gsTranslateActionText(oClientInfo, sActionText, oDynOrderMember.sProp("Language", ""))
                            ElseIf glDataSourceMode = wfDesignModeEnum.Reminder Then
                                Try 'not all Members have language info
                                    sActionText = ToolFunctions.gsTranslateActionText(oClientInfo, sActionText, moHeaderRs.Item("Language").sValue)
                                Catch ex As Exception
                                    'do nothing
                                End Try
                            Else
                                sActionText = ToolFunctions.gsTranslateActionText(oClientInfo, sActionText, "")
                            End If
                        End If

                        ' Barcodes and then text images are filled after translation, so they work
                        ' on the translated text.
                        If mbCalculateBarcodes = True Then
                            sActionText = ToolFunctions.gsFillBarcodes(oClientInfo, sActionText)
                        End If

                        If mbCalculateTextImages = True Then
                            sActionText = ToolFunctions.gsFillTextImages(oClientInfo, sActionText)
                        End If

                        ' This raises the same FieldCalculated event as the position branch, but
                        ' only "BodyRs" is added for the body recordset, and the result does not
                        ' affect row visibility.
                        If mbSendFieldEvents = True Then
                            oColl = New Collection
                            If glDataSourceMode = wfDesignModeEnum.Order Then
                                If lOrderDataType = wfEnOderDataType.Sales Then
                                    oColl.Add(oSalesOrder, "SalesOrder")
                                    oColl.Add(oSalesOrder.Positions.oItem(lOrderPosCounter), "SalesOrderPos")
                                Else
                                    oColl.Add(oPurchaseOrder, "SalesOrder")
                                    oColl.Add(oPurchaseOrder.Positions.oItem(lOrderPosCounter), "SalesOrderPos")
                                End If
                            Else
                                oColl.Add(moBodyRs, "BodyRs")
                            End If
                            oColl.Add(nRow, "Row")
                            oColl.Add(oRs.Fields("Col"), "Col")
                            oColl.Add(oRs.Fields("Actionid"), "ActionID")
                            oColl.Add(nMemberId, "MemberID")
                            oField.bClear()
                            oField.bAppend(sActionText)
                            oColl.Add(oField, "fsCustomFieldText")
                            SysEvents.gbRaiseAfterEventObject(oClientInfo, "wfSysPrintVarTools.DataFunctions", "FieldCalculated", "", oColl, sEvString)
                            sActionText = oField.sString
                            oField.bClear()
                            sData = sData & sActionText

                            oColl = Nothing
                        Else
                            sData = sData & sActionText
                        End If
                    End If
                    oRs.MoveNext()

                Loop
                Finally
                    ' The recordset is closed even when the loop throws. The error then reaches
                    ' the outer Catch and is logged.
                    oRs.Close()
                End Try
                ' Row height is taken from the first cell's Params and added to the running page
                ' height after the row is built.
                sCellHeight = ToolFunctions.gsGetTagValue(sParams, "RowHeight")

                ' With mbCustomDebug set, the mouse handlers call mMouseOver or mMouseOut in the
                ' page and in the parent window. Each call is wrapped in try/catch, so a missing
                ' function raises no script error.
                msGetHtmlRow = vbCrLf _
                                & "<TR" & IIf(bNoCaption, " style='display:none;' ", "") _
                                        & IIf(mbCustomDebug, " onMouseOver='try{mMouseOver(" & nMemberId & ");}catch(e){};try{window.parent.mMouseOver(" & nMemberId & ");}catch(e){}' ", "") _
                                        & IIf(mbCustomDebug, " onMouseOut='try{mMouseOut(" & nMemberId & ");}catch(e){};try{window.parent.mMouseOut(" & nMemberId & ");}catch(e){}' ", "") _
                                & ">" _
                                & sData & "</TR>" & vbCrLf
                mnAddToCurrPageHeight(sCellHeight)
                oField = Nothing
            End If
        Catch ex As Exception
            ' The error is logged through the class field moClientInfo rather than the oClientInfo
            ' parameter. The function then returns whatever it held when the error occurred.
            moClientInfo.LogSysEvent("Error in msGetHTMLRow:" & vbCrLf & ex.Message)
        End Try
    End Function

Private Function msFillDocuments(ByRef oClientInfo As ClientInfo, ByRef sActionText As String) As String

    ' Passes the action text to DocDocumentsT.gsFillDocuments with False as the third argument and
    ' returns its result unchanged.
    msFillDocuments = DocDocumentsT.gsFillDocuments(oClientInfo, sActionText, False)

End Function

	''' <summary>
	''' Tells whether height clipping applies to the form. In Order mode it is True when either the
	''' general property "MakeCalculatedHeightClipping" or the form's AutoClip tag is set, and in
	''' other modes only AutoClip counts.
	''' </summary>
	Private Function mbCheckGeneralHeightClipping(ByVal oClientInfo As ClientInfo, ByVal lFormID As Integer) As Boolean
		Dim sParams As String
		
		' The form's Params are read uncached, and the FormID filter is built by concatenating the
		' number into the condition text.
		sParams = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdPrintForms", "FormID=" & lFormID)
		If glDataSourceMode = wfDesignModeEnum.Order Then
			mbCheckGeneralHeightClipping = gbCBool(GeneralProperties.gbGetGeneralProperty(oClientInfo, "MakeCalculatedHeightClipping"))
			If Not mbCheckGeneralHeightClipping Then
				mbCheckGeneralHeightClipping = gbCBool(ToolFunctions.gsGetTagValue(sParams, "AutoClip"))
			End If
		Else
			mbCheckGeneralHeightClipping = gbCBool(ToolFunctions.gsGetTagValue(sParams, "AutoClip"))
		End If
	End Function
End Class
