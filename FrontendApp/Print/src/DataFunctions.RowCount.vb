' Estimates how many printed rows a form field's text will take, and loads the per-form print
' settings that those estimates rely on. mbInitGlobals reads the form's Params, PageSize and
' Margins values and sets the shared class fields, including nCharWith, msFormSTDFontSize and the
' page-break flags. It has to run before the row-count functions, because they read those fields.
' mlGetCharacterPerRow turns a field width into a number of characters per row, and the overflow
' functions use that number to count the extra wrapped rows between line feeds or "</TD>" tags.
' mlShortDivRowsCount counts the rows that come from DIV blocks in the markup.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Partial Public Class DataFunctions

#Region "Declarations"

#End Region


	''' <summary>
	''' Divides the field width by the shared nCharWith, then widens that base twice: once by a
	''' punctuation percentage, and once by a quarter of the base scaled by the share of characters
	''' that are not upper case. For example, with a width of 6, nCharWith 0.3, no punctuation
	''' tolerance and all-lowercase text: the base is 20, the lowercase share is 100%, so 20 is
	''' added, a quarter of that is 5, and the result is 25. sCurrText must not be Nothing, because
	''' its .Length is read.
	''' </summary>
	Private Function mlGetCharacterPerRow(ByVal oClientInfo As ClientInfo, _
									 ByVal sCurrText As String, _
									 ByVal dFieldWidth As Decimal, _
									 Optional ByVal bUseSpecialCharTolerance As Boolean = True) As Integer

		'   - Make correct FieldWidth calculation 
		'   - Make special Character Tolerance if Needed
		'   - Make char_Density Tolerance by first row domination
		Dim lResult As Integer = glCInt(dFieldWidth / nCharWith)
		If bUseSpecialCharTolerance = True Then
			' ----------------SpecialCharTolerance----------------
			Dim nSpecialCharTolerance As Integer
			' Get special Char amount
			Dim sCurrCutedText As String
			Dim lTextLen As Integer = Len(sCurrText)
			Dim nFactor As Double
			If lTextLen > 0 Then
				sCurrCutedText = msCutHTMLFromText(sCurrText)
				' The punctuation is counted in the tag-stripped text, but the percentage is taken
				' against the raw length including markup, so markup-heavy text gives a lower
				' percentage.
				nFactor = (((mlCountChar(sCurrCutedText, ",", False) + _
					 mlCountChar(sCurrCutedText, "'", False) + _
					 mlCountChar(sCurrCutedText, "!", False) + _
					 mlCountChar(sCurrCutedText, ":", False) + _
					 mlCountChar(sCurrCutedText, """", False) + _
					 mlCountChar(sCurrCutedText, "(", False) + _
					 mlCountChar(sCurrCutedText, ")", False) + _
					 mlCountChar(sCurrCutedText, ".", False) _
					 ) / lTextLen) * 100)
			Else
				nFactor = 1.0
			End If
			' mlLittleCharTolerance acts as a floor, so the widening is never smaller than that
			' percentage; empty text gets a factor of 1.0 and so also falls back to the floor
			' whenever the floor is at least 1.
			If nFactor <= mlLittleCharTolerance Then
				nSpecialCharTolerance = mlLittleCharTolerance
			Else
				nSpecialCharTolerance = glCInt(nFactor)
			End If
			lResult = lResult + glCInt(lResult * (nSpecialCharTolerance / 100))
		End If
		' ----------------SpecialCharTolerance----------------
		Dim lCounter As Integer
		Dim nCharCounter As Integer
		Dim nUpCaseCharCounter As Integer
		Dim nDownCaseCharCounter As Integer

		' The case count runs over the raw text, tag letters included; only the upper-case count
		' is used in what follows.
		For lCounter = 0 To sCurrText.Length - 1 Step 1
			If Char.IsUpper(sCurrText.Chars(lCounter)) Then
				nUpCaseCharCounter = nUpCaseCharCounter + 1
			End If
			If Char.IsLower(sCurrText.Chars(lCounter)) Then
				nDownCaseCharCounter = nDownCaseCharCounter + 1
			End If
		Next
		' Floating division makes this true for any non-empty text, so an empty string leaves the
		' upper-case percentage at 0.
		If sCurrText.Length / 100 > 0 Then
			nCharCounter = glCInt(nUpCaseCharCounter / (sCurrText.Length / 100))
		End If
		' Digits, spaces and punctuation all fall into this lower-case share, because it is simply
		' 100 minus the upper-case percentage.
		Dim ndownCasePercentage As Integer = 100 - nCharCounter
		Dim lAddValue As Integer = glCInt(lResult * (ndownCasePercentage / 100))
		lAddValue = glCInt(lAddValue / 4)
		lResult = lResult + lAddValue
		Return lResult
	End Function


	''' <summary>
	''' Counts the extra wrapped rows in line-feed-separated text. Each segment is measured from the
	''' previous line feed, or from the start, up to the next line feed in the tag-stripped text. A
	''' segment longer than the characters-per-row value adds glCInt(segment / lCharPerRow). For
	''' example, with 25 characters per row, line feeds at 50 and 70 give 50/25 = 2 extra rows,
	''' while the 20-character second segment adds nothing. Text after the last line feed is never
	''' measured.
	''' </summary>
	Private Function mlShortDivRowsCountOverflow(ByVal oClientInfo As ClientInfo, _
										ByVal sText As String, _
										ByVal dFieldWitdh As Decimal) As Integer

		Dim lCharPerRow As Integer

		' Add Overflow from found rows
		lCharPerRow = lCharPerRow + mlGetCharacterPerRow(oClientInfo, sText, dFieldWitdh)

		Dim lResult As Integer
		Dim lChrPos As Integer
		Dim lOverFlowCounter As Integer
		Dim sCutedText As String
		Dim sLook As String = Chr(10)
		Dim lTextLen As Integer
		Dim lLookPos As Integer

		Try
			sCutedText = msCutHTMLFromText(sText)

			lTextLen = Len(sText)

			'--- look for line feed
			If InStr(1, sCutedText, sLook) > 0 Then

				' Each line feed found is measured from lChrPos, which starts at 0, so the first
				' segment counts from the very first character.
				Do
					' Go next LookPos
					lLookPos = InStr(lChrPos + 1, sCutedText, sLook)

					'--- found string
					If lLookPos <> 0 Then

						' Found one DIV so next line
						If (lLookPos - lChrPos) > lCharPerRow Then
							' If converting the ratio fails, the segment still counts as one
							' overflow row instead of aborting the whole count.
							Try
								lOverFlowCounter = lOverFlowCounter + glCInt((lLookPos - lChrPos) / lCharPerRow)
							Catch ex As Exception
								lOverFlowCounter = lOverFlowCounter + 1
							End Try
						End If

					Else
						'   -!- End of Textline -!-
						Exit Do

					End If

					' Moving the start to the found position makes the next InStr search begin
					' just after this line feed.
					lChrPos = lLookPos

				Loop
			End If

			lResult = lOverFlowCounter

			Return lResult

		Catch Ex As Exception

			moClientInfo.LogSysEvent("Error in mlShortDivRowsCountOverflow:" & vbCrLf & Ex.Message)
			Throw Ex

		End Try

	End Function

	''' <summary>
	''' Same overflow count as the line-feed version, but the separator is "&lt;/TD&gt;" and the
	''' search runs over the raw markup. Segment lengths therefore include tag text, measured from
	''' the start of one "&lt;/TD&gt;" to the start of the next.
	''' </summary>
	Private Function mlShortTRRowsCountOverflow(ByVal oClientInfo As ClientInfo, _
										ByVal sText As String, _
										ByVal dFieldWitdh As Decimal) As Integer

		' Add Overflow from found rows
		Dim lCharPerRow As Integer
		lCharPerRow = lCharPerRow + mlGetCharacterPerRow(oClientInfo, sText, dFieldWitdh)

		Dim lResult As Integer
		Dim lChrPos As Integer
		Dim lOverFlowCounter As Integer
		Dim sCutedText As String
		Const sLook As String = "</TD>"
		Dim lTextLen As Integer
		Dim lLookPos As Integer

		Try

			' The markup is kept here, because stripping tags would also remove the "</TD>"
			' separators being searched for.
			sCutedText = sText
			lTextLen = Len(sText)

			'--- look for TD
			If InStr(1, sCutedText, sLook) > 0 Then

				Do
					' Go next LookPos
					lLookPos = InStr(lChrPos + 1, sCutedText, sLook)

					'--- found string
					If lLookPos <> 0 Then

						' Found one TD so next line
						If (lLookPos - lChrPos) > lCharPerRow Then
							Try
								lOverFlowCounter = lOverFlowCounter + glCInt((lLookPos - lChrPos) / lCharPerRow)
							Catch ex As Exception
								lOverFlowCounter = lOverFlowCounter + 1
							End Try
						End If

					Else
						'   -!- End of Textline -!-
						Exit Do

					End If

					lChrPos = lLookPos

				Loop
			End If

			lResult = lOverFlowCounter

			Return lResult

		Catch Ex As Exception

			moClientInfo.LogSysEvent("Error in mlShortDivRowsCountOverflow:" & vbCrLf & Ex.Message)
			Throw Ex

		End Try

	End Function

	''' <summary>
	''' Takes a ready characters-per-row value and widens it by the percentage of narrow letters,
	''' punctuation and spaces in the tag-stripped text. The floor is the same mlLittleCharTolerance
	''' as elsewhere; for example, 40 per row with a 25% share (above the floor) becomes 40 + 10 =
	''' 50. It then runs the same line-feed overflow count.
	''' </summary>
	Private Function mlShortDivRowsCountOverflowOLD(ByVal oClientInfo As ClientInfo, _
											   ByVal sText As String, _
											   ByVal lCharPerRow As Integer) As Integer

		' OBSOLETE
		Dim lResult As Integer
		Dim lChrPos As Integer
		Dim lOverFlowCounter As Integer
		Dim sCutedText As String
		Dim sLook As String = Chr(10)
		Dim lTextLen As Integer
		Dim lLookPos As Integer

		' Add Overflow from found rows
		sCutedText = msCutHTMLFromText(sText)
		' Unlike mlGetCharacterPerRow, the percentage here is taken against the stripped length.
		lTextLen = Len(sCutedText)
		Dim nLowerCasePercentage As Double
		If lTextLen > 0 Then
			nLowerCasePercentage = (((mlCountChar(sCutedText, "l", False) + _
									 mlCountChar(sCutedText, "r", False) + _
									 mlCountChar(sCutedText, "i", False) + _
									 mlCountChar(sCutedText, "t", False) + _
									 mlCountChar(sCutedText, ",", False) + _
									 mlCountChar(sCutedText, "'", False) + _
									 mlCountChar(sCutedText, ":", False) + _
									 mlCountChar(sCutedText, " ", False) + _
									 mlCountChar(sCutedText, "!", False) + _
									 mlCountChar(sCutedText, """", False) + _
									 mlCountChar(sCutedText, "f", False) + _
									 mlCountChar(sCutedText, "(", False) + _
									 mlCountChar(sCutedText, ")", False) + _
									 mlCountChar(sCutedText, ".", False) _
									 ) / lTextLen) * 100)
		Else
			nLowerCasePercentage = 1.0
		End If
		Dim nFactor As Integer
		If nLowerCasePercentage <= mlLittleCharTolerance Then
			nFactor = mlLittleCharTolerance
		Else
			nFactor = glCInt(nLowerCasePercentage)
		End If
		lCharPerRow = lCharPerRow + glCInt(lCharPerRow * (nFactor / 100))

		Try

			sCutedText = msCutHTMLFromText(sText)

			lTextLen = Len(sText)

			'--- look for line feed
			If InStr(1, sCutedText, sLook) > 0 Then

				Do
					' Go next LookPos
					lLookPos = InStr(lChrPos + 1, sCutedText, sLook)

					'--- found string
					If lLookPos <> 0 Then

						' Found one DIV so next line
						If (lLookPos - lChrPos) > lCharPerRow Then
							Try
								lOverFlowCounter = lOverFlowCounter + glCInt((lLookPos - lChrPos) / lCharPerRow)
							Catch ex As Exception
								lOverFlowCounter = lOverFlowCounter + 1
							End Try
						End If

					Else
						'   -!- End of Textline -!-
						Exit Do

					End If

					lChrPos = lLookPos

				Loop
			End If


			lResult = lOverFlowCounter

			Return lResult

		Catch Ex As Exception

			moClientInfo.LogSysEvent("Error in mlShortDivRowsCountOverflow:" & vbCrLf & Ex.Message)
			Throw Ex

		End Try

	End Function

	''' <summary>
	''' Counts rows for DIV-based text. A leading run of text that is not inside a tag counts one
	''' row, and each DIV whose content up to the next "&lt;/DIV" has visible text or "&amp;nbsp;"
	''' counts one more. The markup is normalised first, so empty and nested duplicate DIVs do not
	''' add rows.
	''' </summary>
	Private Function mlShortDivRowsCount(ByVal oClientInfo As ClientInfo, _
										 ByVal sText As String) As Integer

		' This function counts the needed row number of a course test with the /DIV tag.

		' First the function removes all unnecessary spaces and newlines from the string
		' and removes the starting and ending /DIV-s and /DIV-s without text

		' After that the function counts the starting and ending div tags: of at least the different is either -1 or 0
		' 0 indicates that empty divs exists, which means no text, but we add a row for a safety
		' In case of follows we add new rows to the counter
		' 1. Start another divre row
		' 2. Rearching a longer length than char per row

		Dim iResult As Integer
		Dim iLookPos As Integer
		Dim sCutedText As String
		Dim sLookText As String
		Dim sLook As String = "<DIV"
		Dim i As Integer
		Dim j As Integer

		' When the alternate flag is set, the line-feed counter is used instead, and none of the
		' normalisation below happens.
		If mbUseAlternateDivCount = True Then
			Return mlShortDivRowsCount_old(oClientInfo, sText, Chr(10))
		End If

		Try

			sCutedText = msCutHTMLFromText(sText)
			sCutedText = Replace(sCutedText, Chr(10), "")
			sCutedText = Replace(sCutedText, Chr(11), "")
			sCutedText = Replace(sCutedText, Chr(13), "")

			' Text with no visible characters once tags and line breaks are removed needs no rows
			' at all.
			If Len(sCutedText) = 0 Then Return 0

			' Remove spaces from the original text
			sText = Replace(sText, Chr(10), "")
			sText = Replace(sText, Chr(11), "")
			' Once the control characters are gone, tags that line breaks had kept apart now sit
			' side by side, so the literal patterns below can match. The font-size pattern only
			' matches the exact style string that mbInitGlobals builds into msFormSTDFontSize.
			sText = Replace(sText, Chr(13), "")

			' Remove empty divs from the original text
			sText = Replace(sText, "<DIV></DIV>", "")

			' Remove empty divs from the original text
			sText = Replace(sText, "<DIV id=innerDiv name=""innerDiv""><DIV>", "")


			' Remove unnecessary fontsize from div and replace to <DIV>
			sText = Replace(sText, "<div " & msFormSTDFontSize & " >", "<DIV>")

			' First if there are identical divs next to each other replace to leave just one.
			Do While InStr(1, sText, "<DIV><DIV>", vbTextCompare) <> 0
				' Replace runs in a loop because one pass over "<DIV><DIV><DIV>" can leave a new
				' adjacent pair; it stops once no pair remains, ignoring case.
				sText = Replace(sText, "<DIV><DIV>", "<DIV>", 1, -1, vbTextCompare)
			Loop

			' First if there are identical divs next to each other replace to leave just one.
			Do While InStr(1, sText, "</DIV></DIV>", vbTextCompare) <> 0
				sText = Replace(sText, "</DIV></DIV>", "</DIV>", 1, -1, vbTextCompare)
			Loop

			' Remove an extra space which CLS automaticly add to the beginning of a DIV.
			sText = Replace(sText, "> </", "></")

			' Cuted Text
			sLookText = sText

			' For first time compare 
			If Left(sCutedText, 1) = Left(sLookText, 1) Then
				' If the visible text and the markup begin with the same character, the markup
				' starts with plain text instead of a tag, and that text takes its own row.
				iResult = iResult + 1
			End If

			i = Len(sText)

			' Starting j at -2 makes the first search begin at position 1. Later searches begin
			' three past the previous "<DIV", so the same tag is never found twice.
			j = -2

			Do
				iLookPos = InStr(j + 3, sLookText, sLook)
				If iLookPos <> 0 Then

					' ------------------------
					' This is a helping block to debug the counting
					Dim iStart As Integer = 0
					Dim iEnd As Integer = 0
					Dim iContent As String = ""


					iStart = (InStr(iLookPos, sLookText, ">")) + 1
					' iStart points just past the tag's ">", and iEnd just before the next
					' "</DIV". For "<DIV></DIV>", iEnd is one less than iStart, so the content
					' stays empty.
					iEnd = (InStr(iStart, sLookText, "</DIV") - 1)

					iContent = ""
					If iEnd - iStart >= 0 Then iContent = Mid(sText, iStart, iEnd - iStart + 1)

					' A div holding &nbsp; counts as a row even without visible text.
					If InStr(1, iContent, "&nbsp;", vbTextCompare) > 0 Then
						iResult = iResult + 1
						GoTo END_LOOP
					End If

					' Spaces are removed after stripping, so a DIV holding only spaces or markup
					' is skipped and adds no row.
					iContent = Replace(msCutHTMLFromText(iContent), " ", "")

					If iContent = "" Then
						GoTo END_LOOP
					End If

					' ------------------------

					iResult = iResult + 1
END_LOOP:
					j = (iLookPos)

				Else
					Exit Do
				End If

			Loop

			Return iResult


		Catch Ex As Exception
			moClientInfo.LogSysEvent("Error in mlShortDivRowsCount:" & vbCrLf & Ex.Message)
			Throw Ex
		End Try
	End Function

	''' <summary>
	''' Counts runs of sLook in the tag-stripped text: an occurrence counts only if it is not at
	''' position 1 and the character before it is not sLook itself. With a line feed, "A", LF, LF,
	''' "B", LF, "C" gives 2. Both parameters are ByRef, so removing the empty DIVs also changes the
	''' caller's text variable.
	''' </summary>
	Private Function mlShortDivRowsCount_old(ByVal oClientInfo As ClientInfo, _
										ByRef sText As String, _
										ByRef sLook As String) As Integer

		Dim iResult As Integer
		Dim sCutedText As String
		Dim i As Integer
		Dim j As Integer
		Try
			' First remove empty divs
			'----------------------------------
			sText = Replace(sText, sLook & "<DIV></DIV>", "")

			sCutedText = msCutHTMLFromText(sText)
			sCutedText = Replace(sCutedText, Chr(11), "")
			sCutedText = Replace(sCutedText, Chr(13), "")

			i = Len(sText)
			If InStr(1, sCutedText, sLook) > 0 And sCutedText <> Chr(13) Then
				Do
					j = InStr(j + 1, sCutedText, sLook)
					If j <> 0 Then
						If (j - 1) > 0 Then
							' Comparing one character against sLook only matches when sLook is a
							' single character, which is the line-feed case used by the caller.
							If InStr(1, Mid(sCutedText, j - 1, 1), sLook, vbTextCompare) = 0 Then
								iResult = iResult + 1
							End If
						End If
					Else
						Exit Do
					End If
				Loop
			End If
			Return iResult

		Catch Ex As Exception
			moClientInfo.LogSysEvent("Error in mlShortDivRowsCount:" & vbCrLf & Ex.Message)
			Throw Ex
		End Try

	End Function

	''' <summary>
	''' Loads the form's print settings from tdPrintForms and stores them in the class fields that
	''' the rendering and row-count code read. Params is a tag list where "-1" usually means on.
	''' Some flags default to on when their tag is missing, and others are on only for "-1". Any
	''' failure, including a PageSize or Margins value with too few ";"-separated fields, is logged
	''' and rethrown.
	''' </summary>
	Private Function mbInitGlobals(ByVal oClientInfo As ClientInfo, _
									ByVal nMemberId As Int32, _
									ByVal sFormID As String, _
									ByVal sPreview As String) As Boolean

		Dim sNewPBFactor As String
		Dim sNewBRFactor As String
		Dim sCurrCharWith As String
		Dim sCurrCharRowHeight As String
		Dim sPosDocHeight As String

		Dim nFooterHeight As Double
		Dim nTopMargin As Double
		Dim sParam As String

		Dim sMargins As String
		Dim sTempHeight As String
		Dim sFormIDWhere As String

		Try

			'---------------------------------------------------------

			sFormIDWhere = "FormID='" & Replace(sFormID, "'", "''") & "'"

			' The form id is embedded in the WHERE text with its single quotes doubled, so an id
			' containing a quote still forms a valid string literal.
			sParam = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdPrintForms", _
												sFormIDWhere, , PublicEnums.wfEnumDataSources.wfCUTable)
			' Default values, for compatibility the old AutoPB value is -1
			If sParam = "" Then
				sParam = "AutoPB:-1;DefaultFontHeight:9;PBFactor:1"
			End If

			' Get Form Column width
			msFormPageSizeParam = DataMethods.gsGetDBValue(oClientInfo, "PageSize", "tdPrintForms", _
														   sFormIDWhere, , PublicEnums.wfEnumDataSources.wfCUTable)

			' Get actual form values
			msFormHeight = Replace(Split(msFormPageSizeParam, ";")(2), ",", ".")

			'Get Header, Footer, Left and Right Margin
			sMargins = DataMethods.gsGetDBValue(moClientInfo, "Margins", "tdPrintForms", _
												sFormIDWhere, , PublicEnums.wfEnumDataSources.wfCUTable)
			'Add footer margin  to the page length
			sTempHeight = Split(sMargins, ";")(4)
			'If system cant convert a value to double it uses 0 instead 
			nTopMargin = DataTypeFunctions.Val(Replace(Split(sMargins, ";")(2), ",", "."))
			' The Margins fields at index 2 and 3 are taken from the PageSize height at index 2,
			' with commas turned into dots. For example, a height of 297 with margins of 10 and 15
			' leaves 272. gsCStr's result is then converted back to dot decimals.
			nFooterHeight = DataTypeFunctions.Val(Replace(Split(sMargins, ";")(3), ",", "."))

			'70,0-110,7-10,24-16,1-6,35
			msFormHeight = Replace(gsCStr(DataTypeFunctions.Val(msFormHeight) - nFooterHeight - nTopMargin), ",", ".")


			' The width is the second PageSize field, kept as a dot-decimal string.
			msFormWidth = Replace(Split(msFormPageSizeParam, ";")(1), ",", ".")

			' Store form values in global variables
			'---------------------------------------------------------
			msFormID = sFormID
			msPreview = sPreview


			sParam = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdPrintForms", _
												sFormIDWhere, , PublicEnums.wfEnumDataSources.wfCUTable)
			If sParam = "" Then sParam = "AutoPB:-1;DefaultFontHeight:9;PBFactor:1"

			' These two flags are only ever set to True here, so a True left from an earlier call
			' persists when the tag is not "-1".
			If ToolFunctions.gsGetTagValue(sParam, "AutoPB") = "-1" Then mbUseAutoPB = True
			If ToolFunctions.gsGetTagValue(sParam, "BrowserHeightCalc") = "-1" Then mbBrowserHeightCalc = True


			sNewPBFactor = ToolFunctions.gsGetTagValue(sParam, "PBFactor")
			If sNewPBFactor = "" Then sNewPBFactor = "1,0"
			' A missing PBFactor or BRFactor means a factor of 1; commas are turned into dots
			' before myVal parses the value.
			mnToleranceFactor = myVal(Replace(sNewPBFactor, ",", "."))

			sNewBRFactor = ToolFunctions.gsGetTagValue(sParam, "BRFactor")
			If sNewBRFactor = "" Then sNewBRFactor = "1,0"
			mnBRToleranceFactor = myVal(Replace(sNewBRFactor, ",", "."))

			msFormSTDFontSize = ToolFunctions.gsGetTagValue(sParam, "DefaultFontHeight")

			' A missing font height is treated as 9, so it then takes the normal path below and
			' ends as "style='font-size:9pt'", with a combo size of 8 and height 0.316.
			If msFormSTDFontSize = "" Then
				' Old SPO form compatibillity 
				msFormSTDFontSize = gsCStr(9)
				msSTDCombTextFontSize = gsCStr(8)
				mnSTDCombTextFontHeight = gsCStr(0.316)
			End If

			' "na" turns off the font-size style entirely. Any other value is used as N points,
			' giving a combo size of N-1 and a height of (N-1)*0.0395; for 11 that is 10 and
			' 0.395.
			If msFormSTDFontSize = "na" Then
				msFormSTDFontSize = ""
				msSTDCombTextFontSize = ""
				mnSTDCombTextFontHeight = gsCStr(0.316)
			Else
				msSTDCombTextFontSize = gsCStr(glCInt(msFormSTDFontSize) - 1)
				mnSTDCombTextFontHeight = gsCStr((glCInt(msFormSTDFontSize) - 1) * 0.0395)
				msFormSTDFontSize = "style='font-size:" & msFormSTDFontSize & "pt'"
			End If


			msFormFontFamily = ToolFunctions.gsGetTagValue(sParam, "FontFamily")
			If msFormFontFamily <> "" Then msFormFontFamily = "style='Font-Family:" & msFormFontFamily & ";'"

			sCurrCharWith = ToolFunctions.gsGetTagValue(sParam, "DefaultFontHeight")
			If sCurrCharWith <> "" And sCurrCharWith <> "na" Then
				' Character width and row height grow linearly from the 9-point base. For 11
				' points, nCharWith = 0.216 + 2*0.024 = 0.264 and nCharRowHeight = 0.3555 +
				' 2*0.0395 = 0.4345. An empty tag uses the fixed 0.3 and 0.4, even though the font
				' size was defaulted to 9 above.
				nCharWith = 0.216 + (glCInt(sCurrCharWith) - 9) * 0.024
				nCharRowHeight = 0.3555 + (glCInt(sCurrCharWith) - 9) * 0.0395
				' increase nCharRowHeight char height
				If (oClientInfo.oSessionCache.glGetValue("AspPrint", "Mode", "Pdf", 0) = -1) Then
					' In PDF mode, which the session cache marks with -1, rows are 12% taller.
					nCharRowHeight = nCharRowHeight * 1.12
				End If
			Else
				nCharWith = 0.3
				nCharRowHeight = 0.4
			End If
			sCurrCharWith = ToolFunctions.gsGetTagValue(sParam, "DefaultCharWidthMult")
			' The optional multipliers are applied after the PDF adjustment, so they scale the
			' already-adjusted values.
			If sCurrCharWith <> "" Then nCharWith = nCharWith * myVal(Replace(sCurrCharWith, ",", "."))

			sCurrCharRowHeight = ToolFunctions.gsGetTagValue(sParam, "DefaultCharHeightMult")
			If sCurrCharRowHeight <> "" Then nCharRowHeight = nCharRowHeight * myVal(Replace(sCurrCharRowHeight, ",", "."))

			sPosDocHeight = ToolFunctions.gsGetTagValue(sParam, "PosDocHeight")
			If sPosDocHeight <> "" And sPosDocHeight <> "na" Then
				msPosDocumentHeight = sPosDocHeight
			Else
				msPosDocumentHeight = ""
			End If


			' New PageBreaks Class
			If (ToolFunctions.gsGetTagValue(sParam, "PBBlockCalc") = "" Or ToolFunctions.gsGetTagValue(sParam, "PBBlockCalc") = "-1") And mbUseAutoPB = True Then
				' Block, footer and header page-break handling are on by default, but only while
				' AutoPB is on.
				mbPBBlockCalc = True
			Else
				mbPBBlockCalc = False
			End If

			'set footerPB
			If (ToolFunctions.gsGetTagValue(sParam, "FooterPB") = "" Or ToolFunctions.gsGetTagValue(sParam, "FooterPB") = "-1") And mbUseAutoPB = True Then
				mbFooterPB = True
			Else
				mbFooterPB = False
			End If

			'Set HeaderPB
			If (ToolFunctions.gsGetTagValue(sParam, "HeaderPB") = "" Or ToolFunctions.gsGetTagValue(sParam, "HeaderPB") = "-1") And mbUseAutoPB = True Then
				mbHeaderPB = True
			Else
				mbHeaderPB = False
			End If
			If ToolFunctions.gsGetTagValue(sParam, "ReplaceCHR32") = "-1" Then
				mbReplaceCHR32 = True
			Else
				mbReplaceCHR32 = False
			End If

			' These flags default to on and are turned off only by a value other than "" or "-1",
			' while the two below stay on unless the tag is exactly "0".
			If ToolFunctions.gsGetTagValue(sParam, "HeightCalcWithTR") = "" Or ToolFunctions.gsGetTagValue(sParam, "HeightCalcWithTR") = "-1" Then
				mbHeightCalcWithTR = True
			Else
				mbHeightCalcWithTR = False
			End If
			If (ToolFunctions.gsGetTagValue(sParam, "MinOneRow") = "") Or (ToolFunctions.gsGetTagValue(sParam, "MinOneRow") = "-1") Then
				mbMinOneRow = True
			Else
				mbMinOneRow = False
			End If

			' Sometimes height calculation with div counting is not wanted
			If ToolFunctions.gsGetTagValue(sParam, "HeightCalcWithDiv") = "0" Then
				mbHeightCalcWithDiv = False
			Else
				mbHeightCalcWithDiv = True
			End If
			If ToolFunctions.gsGetTagValue(sParam, "SendFieldEvents") = "" Or ToolFunctions.gsGetTagValue(sParam, "SendFieldEvents") = "-1" Then
				mbSendFieldEvents = True
			Else
				mbSendFieldEvents = False
			End If
			If ToolFunctions.gsGetTagValue(sParam, "SendDataCodeEvents") = "" Or ToolFunctions.gsGetTagValue(sParam, "SendDataCodeEvents") = "-1" Then
				mbSendDataCodeEvents = True
			Else
				mbSendDataCodeEvents = False
			End If
			If ToolFunctions.gsGetTagValue(sParam, "TranslateText") = "" Or ToolFunctions.gsGetTagValue(sParam, "TranslateText") = "-1" Then
				mbTranslateText = True
			Else
				mbTranslateText = False

			End If
			' Debug turns on both flags, but the CustomDebug tag then decides mbCustomDebug alone,
			' so Debug:-1 without CustomDebug:-1 leaves mbCustomDebug off.
			If ToolFunctions.gsGetTagValue(sParam, "Debug") = "-1" Then
				mbDebug = True
				mbCustomDebug = True
			Else
				mbDebug = False
				mbCustomDebug = False
			End If
			If ToolFunctions.gsGetTagValue(sParam, "CustomDebug") = "-1" Then
				mbCustomDebug = True
			Else
				mbCustomDebug = False
			End If
			If ToolFunctions.gsGetTagValue(sParam, "DecodeGlobalValues") = "0" Then
				mbDecodeGlobalValues = False
			Else
				mbDecodeGlobalValues = True
			End If
			If ToolFunctions.gsGetTagValue(sParam, "CalculateBarcodes") = "0" Then
				mbCalculateBarcodes = False
			Else
				mbCalculateBarcodes = True
			End If

			If ToolFunctions.gsGetTagValue(sParam, "CalculateTextImages") = "0" Then
				mbCalculateTextImages = False
			Else
				mbCalculateTextImages = True
			End If
			' mdFirstPageStartHeight is only assigned when the tag is present; otherwise it keeps
			' its previous value.
			If ToolFunctions.gsGetTagValue(sParam, "FirstPageStartHeight") <> "" Then
				mdFirstPageStartHeight = DataTypeFunctions.gdCDbl(ToolFunctions.gsGetTagValue(sParam, "FirstPageStartHeight"))
			End If
			If ToolFunctions.gsGetTagValue(sParam, "CalcUserText") = "-1" Then
				mbCalcUserText = True
			Else
				mbCalcUserText = False
			End If

			' Marks the settings as loaded and clears the report group value, so group tracking
			' starts fresh for this form.
			mbInitState = True
			msRptGroupValue = ""
			Return True
			'------------------------------------

		Catch ex As Exception
			moClientInfo.LogSysEvent("Error in mbInitGlobals:" & vbCrLf & ex.Message)
			Throw ex
		End Try

	End Function

End Class
