' Expands the inline markers that print-form action texts carry into final text, and maintains the
' layout rows and attribute actions those forms are built from. The text functions each take the
' action text and return it with every marker block of their own kind replaced by a translation, a
' barcode or text image tag, the chosen branch of a condition, or a formatted value. A start
' marker without a matching end marker is defused or removed instead of expanded. The row
' functions renumber tdPrintFormsMemberContent rows with Row+1 or Row-1 updates before inserting
' or after deleting, so row numbers per member stay contiguous. The code is compiled only when the
' CONFIG symbol is not "Health".
#If Not CONFIG = "Health" Then
Imports wfSysData

Imports wfAspSalesTools
Imports wfSysTools
Imports wfAspPurchaseTools
Imports wfSalesOrders
Imports wfPurchaseOrders
Imports wfSysXml
Imports wfAspReporting
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Tools.RecordFunctions
Imports dorrador.Sys.Salesmanager
Imports dorrador.Sys.Permissions
Imports dorrador.Sys

Partial Public Class ToolFunctions
    ''' <summary>
    ''' Align value given to every blank cell that gbInsertSectionRow creates.
    ''' </summary>
    Private Const csDefAlign As String = "0;0"
    ''' <summary>
    ''' Params value (column width and row height keys with empty values) given to every blank cell
    ''' that gbInsertSectionRow creates.
    ''' </summary>
    Private Const csDefParamsElse As String = "ColWidth:;RowHeight:;"

#Region "Private Functions"
#Region "Add Single Action Tools"

    ''' <summary>
    ''' Replaces each "$TRA$text$TRE$" block with the translation of text. It uses
    ''' gsTranslateUserLanguage when sLanguage is given and gsTranslate otherwise. For example,
    ''' "Sum: $TRA$Total$TRE$" becomes "Sum: " followed by the translation of "Total". Both markers
    ''' are five characters long, which is where the offsets of 5 come from.
    ''' </summary>
    Public Shared Function gsTranslateActionText(ByVal oClientInfo As ClientInfo, ByVal sActionText As String, Optional ByVal sLanguage As String = "") As String

        ' Each pass of the loop handles the first remaining start marker and then searches again
        ' from the beginning, so blocks are resolved left to right until no "$TRA$" is left.
        Dim iPositionStart As Integer = InStr(1, sActionText, "$TRA$")
        Dim iPositionEnd As Integer
        Dim sNewAction As String
        Dim sTranslatedText As String

        Do While iPositionStart > 0

            sTranslatedText = ""
            ' The end marker is the first "$TRE$" anywhere in the text, not the first one after
            ' the current start marker.
            iPositionEnd = InStr(1, sActionText, "$TRE$")

            If iPositionEnd > 0 Then

                ' An empty sLanguage means the default translation of the client is used.
                If sLanguage <> "" Then
                    sTranslatedText = gsTranslateUserLanguage(oClientInfo, Mid(sActionText, iPositionStart + 5, iPositionEnd - iPositionStart - 5), sLanguage)
                Else
                    sTranslatedText = gsTranslate(oClientInfo, Mid(sActionText, iPositionStart + 5, iPositionEnd - iPositionStart - 5))
                End If

                ' The text before the start marker, the translation, and everything after the
                ' five-character end marker are joined. Both markers therefore disappear.
                sNewAction = Left(sActionText, iPositionStart - 1) & sTranslatedText & Mid(sActionText, iPositionEnd + 5)

            Else
                ' With no end marker, the leading "$" is kept and "TRA$" is dropped, so this
                ' position no longer matches "$TRA$" and the loop can terminate.
                sNewAction = Left(sActionText, iPositionStart) & Mid(sActionText, iPositionStart + 5)
            End If

            sActionText = sNewAction
            iPositionStart = InStr(1, sActionText, "$TRA$")

        Loop

        Return sActionText

    End Function


    ''' <summary>
    ''' Each "$BARCODES$code;height;width;height$BARCODEE$" block becomes an IMG tag that points at
    ''' getBarcode.aspx under the web root. Both markers are ten characters long. The part after the
    ''' barcode value is optional.
    ''' </summary>
    Public Shared Function gsFillBarcodes(ByVal oClientInfo As ClientInfo, ByVal sActionText As String) As String
        '-----------------------------------------------------------------------
        ' 
        ' Name:     gsFillBarcodes(oClientInfo,sActionText)
        ' Function: Barcodes in html-Code übertragen
        ' Parameter:oClientInfo      Mandanteninfo
        '           sActionText     zu belegendes String
        ' Return:   sActionText      fertiger text
        '
        ' Used:     
        '-----------------------------------------------------------------------
        Dim iPositionStart As Integer, iOption As Integer, aOption() As String
        Dim sWidth As String = ""
        Dim sHeigth As String = ""
        Dim sStyleHeight As String = ""
        Dim bSSL As Boolean
        Dim sActionCode As String
        Dim sBarcode As String
        Dim sImage As String

        ' Bezug zum Datenzugriff
        Dim oData As New DataFunctions

        ' The option is compared case-insensitively as text. When it is "true", the web root is
        ' built for SSL.
        bSSL = (LCase(SysOptions.sOption("ForceDocumentsSSL", oClientInfo.sAppName)) = "true")

        ' Like the translation loop, each pass takes the first start marker and pairs it with the
        ' first end marker in the whole text.
        iPositionStart = InStr(1, sActionText, "$BARCODES$")

        Do While iPositionStart > 0

            sImage = ""
            sStyleHeight = ""
            sWidth = ""
            sHeigth = ""
            Dim iPositionEnd As Integer = InStr(1, sActionText, "$BARCODEE$")

            If iPositionEnd > 0 Then

                Try

                    ' Text between the two ten-character markers, e.g. "4711;40px;200" for
                    ' "$BARCODES$4711;40px;200$BARCODEE$".
                    sActionCode = Mid(sActionText, iPositionStart + 10, iPositionEnd - iPositionStart - 10)

                    ' A block containing "§" is handed to gsExecuteSQL, and its result replaces
                    ' the block content before the options are split.
                    If InStr(1, sActionCode, "§", True) > 0 Then
                        sActionCode = oData.gsExecuteSQL(sActionCode)
                    End If

                    ' Options are only parsed when a semicolon exists. Otherwise the whole content
                    ' is the barcode value and no size parameters are added.
                    iOption = (InStr(1, sActionCode, ";", True))

                    If iOption > 0 Then
                        aOption = Split(sActionCode, ";")

                        ' For "4711;40px;200" there are 3 parts. The tag then gets the style
                        ' height "40px" and "&Width=200". A fourth part becomes "&Height=". A
                        ' second part only ever feeds the inline style, never the URL.
                        Select Case aOption.Length
                            Case 4
                                ' Barcode;Höhe;Breite;Höhe
                                sStyleHeight = " Style='height:" & aOption(1) & "' "
                                sWidth = "&Width=" & aOption(2)
                                sHeigth = "&Height=" & aOption(3)
                            Case 3
                                ' Barcode;Höhe;Breite
                                sStyleHeight = " Style='height:" & aOption(1) & "' "
                                sWidth = "&Width=" & aOption(2)
                            Case 2
                                ' Barcode;Höhe
                                sStyleHeight = " Style='height:" & aOption(1) & "' "
                            Case 1
                                ' Barcode
                        End Select
                        ' The barcode value is everything before the first semicolon, here "4711".
                        sBarcode = Left(sActionCode, iOption - 1)
                    Else
                        sBarcode = sActionCode
                    End If

                Catch

                    ' If evaluation or parsing throws, the raw block content is used as the
                    ' barcode and no width or height parameters are sent.
                    sWidth = ""
                    sHeigth = ""
                    sBarcode = Mid(sActionText, iPositionStart + 10, iPositionEnd - iPositionStart - 10)

                End Try

                ' The barcode value goes into the query string exactly as produced above. The
                ' image URL also carries the client ID so the page can resolve the client.
                sImage = "<IMG " & sStyleHeight & " SRC='" & SysOptions.sWebRootName(bSSL, oClientInfo.sAppName) & "/ie50/system/printvariants/getBarcode.aspx?ClientID=" _
                    & oClientInfo.sClientID & "&Barcode=" & sBarcode & sWidth & sHeigth & "'>"

                ' Barcode ersetzten
                sActionText = Left(sActionText, iPositionStart - 1) & sImage & Mid(sActionText, iPositionEnd + 10)

            Else

                ' Marker wieder entfernen
                sActionText = Left(sActionText, iPositionStart) & Mid(sActionText, iPositionStart + 10)

            End If

            ' Search again from the start, because the replacement changed the positions in the
            ' text.
            iPositionStart = InStr(1, sActionText, "$BARCODES$")

        Loop

        ' Datenzugriff freigeben
        oData = Nothing


        Return sActionText

    End Function


    ''' <summary>
    ''' Resolves "|IF|cond|THEN|a|ELSE|b|END|" blocks. Each block is replaced by a or b, and the
    ''' ELSE part is optional. It handles one block per call and calls itself again while any "|IF|"
    ''' remains, so nested and consecutive blocks are all resolved.
    ''' </summary>
    Public Shared Function gsCheckConditions(ByVal oClientInfo As ClientInfo, ByVal sActionText As String) As String
        '-----------------------------------------------------------------------
        '
        'Name:     gsCheckCondiftions(oClientInfo,sActionText)
        'Function: Macro-Zeichen für Bedingt-Text in text ersetzten
        'Parameter:oClientInfo        Mandanteninfo
        '          sActionText       zu belegendes String
        'Return:    --
        '
        'Used:     
        '-----------------------------------------------------------------------

        Dim iPositionStart As Integer, iPositionThen As Integer, iPositionElse As Integer, iPositionEnd As Integer

        Dim bCondition As Boolean
        Dim sCondition As String = ""
        Dim sTextTrue As String = ""
        Dim sTextFalse As String = ""
        Dim aValues() As String
        Dim iOption As Integer
        Dim iPositionStartInner As Integer

        ' All markers are located by their first occurrence in the text, so the first |THEN|,
        ' |ELSE| and |END| are taken to belong to the first |IF|; an |ELSE| after that |END|
        ' belongs to a later block.
        iPositionStart = InStr(1, sActionText, "|IF|")

        ' Text without "|IF|" is returned unchanged.
        If iPositionStart > 0 Then

            iPositionThen = InStr(1, sActionText, "|THEN|")
            iPositionElse = InStr(1, sActionText, "|ELSE|")
            iPositionEnd = InStr(1, sActionText, "|END|")
            ' The condition is the text between "|IF|" (4 characters) and "|THEN|".
            sCondition = Mid(sActionText, iPositionStart + 4, iPositionThen - (iPositionStart + 4))
            ' HTML-escaped comparison signs are turned back into > and < so they can be recognised
            ' as operators below.
            sCondition = Replace(sCondition, "&gt;", ">", True)
            sCondition = Replace(sCondition, "&lt;", "<", True)

            ' An ELSE that comes after the first END belongs to another block. In that case the
            ' false text stays empty and the whole block is removed when the condition is false.
            If iPositionElse > 0 And iPositionElse < iPositionEnd Then
                sTextTrue = Mid(sActionText, iPositionThen + 6, (iPositionElse) - (iPositionThen + 6))
                sTextFalse = Mid(sActionText, iPositionElse + 6, iPositionEnd - (iPositionElse + 6))
            Else
                sTextTrue = Mid(sActionText, iPositionThen + 6, (iPositionEnd) - (iPositionThen + 6))
            End If

            ' The flag starts false. Any error while comparing, such as a missing right-hand side,
            ' leaves it false and the ELSE text is used.
            bCondition = False
            If iPositionThen > 0 Then

                Try

                    ' The four operator tests are independent, and any test that matches sets the
                    ' flag. A condition containing "<>" is also checked by the ">" and "<" tests.
                    ' For example, "A=A" is true by plain string comparison.
                    iOption = (InStr(1, sCondition, "=", True))

                    If iOption > 0 Then

                        aValues = Split(sCondition, "=")

                        If aValues(0) = aValues(1) Then
                            bCondition = True
                        End If

                    End If

                    ' The "<>" test compares the two sides as strings. For example, "A<>B" is
                    ' true.
                    iOption = (InStr(1, sCondition, "<>", True))

                    If iOption > 0 Then

                        aValues = Split(sCondition, "<>")

                        If aValues(0) <> aValues(1) Then
                            bCondition = True
                        End If

                    End If

                    ' ">" and "<" compare numerically through Val, which yields 0 for non-numeric
                    ' text. For example, "5>3" gives 5 > 3, which is true, while "abc>1" gives 0 >
                    ' 1, which is false.
                    iOption = (InStr(1, sCondition, ">", True))

                    If iOption > 0 Then
                        aValues = Split(sCondition, ">")
                        If gcCCur(Val(aValues(0))) > gcCCur(Val(aValues(1))) Then
                            bCondition = True
                        End If
                    End If

                    ' With "<", "2<10" is true because the sides are compared as numbers, not as
                    ' strings.
                    iOption = (InStr(1, sCondition, "<", True))

                    If iOption > 0 Then
                        aValues = Split(sCondition, "<")
                        If gcCCur(Val(aValues(0))) < gcCCur(Val(aValues(1))) Then
                            bCondition = True
                        End If

                    End If

                Catch
                End Try

            End If

            ' When the chosen text itself contains "|IF|", the rebuilt text is resolved
            ' recursively. Otherwise the text is rebuilt first and any later blocks are resolved
            ' by a further call.
            If bCondition Then
                iPositionStartInner = InStr(1, sTextTrue, "|IF|")
                If iPositionStartInner > 0 Then
                    ' The block from "|IF|" through the five-character "|END|" is replaced by the
                    ' chosen text.
                    sActionText = gsCheckConditions(oClientInfo, Left(sActionText, iPositionStart - 1) & sTextTrue & Mid(sActionText, iPositionEnd + 5))
                Else
                    ' The same replacement is made, followed by a check for further blocks
                    ' elsewhere in the text.
                    sActionText = Left(sActionText, iPositionStart - 1) & sTextTrue & Mid(sActionText, iPositionEnd + 5)
                    iPositionStartInner = InStr(1, sActionText, "|IF|")
                    If iPositionStartInner > 0 Then
                        sActionText = gsCheckConditions(oClientInfo, sActionText)
                    End If
                End If

            Else
                ' This is the false branch. sTextFalse is empty when the block has no ELSE, so the
                ' whole block disappears.
                iPositionStartInner = InStr(1, sTextFalse, "|IF|")
                If iPositionStartInner > 0 Then
                    sActionText = gsCheckConditions(oClientInfo, Left(sActionText, iPositionStart - 1) & sTextFalse & Mid(sActionText, iPositionEnd + 5))
                Else
                    sActionText = Left(sActionText, iPositionStart - 1) & sTextFalse & Mid(sActionText, iPositionEnd + 5)
                    iPositionStartInner = InStr(1, sActionText, "|IF|")
                    If iPositionStartInner > 0 Then
                        sActionText = gsCheckConditions(oClientInfo, sActionText)
                    End If
                End If
            End If

        End If

        Return sActionText

    End Function

    ''' <summary>
    ''' Replaces "|FORMAT,fmt|value|FORMATEND|" with value formatted by fmt. It handles one block
    ''' per call and recurses while more remain. A value with two date separators is formatted as a
    ''' DateTime. Any other non-empty value is converted with gcCCur and passed to Format. An empty
    ''' value yields empty text.
    ''' </summary>
    Public Shared Function gsCheckFormats(ByVal oClientInfo As ClientInfo, ByVal sActionText As String) As String
        '-----------------------------------------------------------------------
        '
        'Name:     gsCheckFormats(oClientInfo,sActionText)
        'Function: |Format-Zeichen für Format-Texte in text ersetzten
        'Parameter:oClientInfo        Mandanteninfo
        '          sActionText       zu belegendes String
        'Return:    --
        '
        'Used:     
        '-----------------------------------------------------------------------

        Dim iPositionStart As Integer, iPositionEnd As Integer
        Dim iSemicolon As Integer
        Dim sFormat As String = ""
        Dim sValue As String = ""
        Dim sText As String = ""

        ' "|FORMAT," is 8 characters, which gives the offset used for the format string.
        iPositionStart = InStr(1, sActionText, "|FORMAT,")

        If iPositionStart > 0 Then

            Try

                ' The first "|" after the start marker ends the format string, so a format cannot
                ' itself contain "|".
                iSemicolon = InStr((iPositionStart + 1), sActionText, "|")
                iPositionEnd = InStr(iPositionStart, sActionText, "|FORMATEND|")

                ' For "|FORMAT,0.00|12.5|FORMATEND|", sFormat is "0.00" and sValue is "12.5". Only
                ' one dot is present, so myIsDate is false and the numeric Format branch is taken.
                sFormat = Mid(sActionText, iPositionStart + 8, iSemicolon - (iPositionStart + 8))
                sValue = Mid(sActionText, iSemicolon + 1, iPositionEnd - iSemicolon - 1)


                ' Values such as "1.2.3" with two separators of the same kind are tried as dates
                ' first.
                If myIsDate(sValue) Then
                    Dim dtDate As System.DateTime = gdtCDate(sValue)
                    sText = dtDate.ToString(sFormat)
                Else
                    If Not sValue = "" Then
                        sText = Format(gcCCur(sValue), sFormat)
                    End If
                End If

            Catch
            End Try

            ' A failure while parsing or formatting leaves sText empty, so a block with an end
            ' marker is simply removed. "|FORMATEND|" is 11 characters long.
            If iPositionEnd > 0 Then
                sActionText = Left(sActionText, iPositionStart - 1) & sText & Mid(sActionText, iPositionEnd + 11)
            Else
                ' With no end marker, only "FORMAT," is removed and the leading "|" is kept, so
                ' this start position no longer matches and the recursion ends.
                sActionText = Left(sActionText, iPositionStart) & Mid(sActionText, iPositionStart + 8)
            End If
            Dim iPositionStartInner As Integer = InStr(1, sActionText, "|FORMAT,")

            If iPositionStartInner > 0 Then
                ' Each recursive call handles the next block from the start of the already-rebuilt
                ' text.
                sActionText = gsCheckFormats(oClientInfo, sActionText)
            Else
                'do nothing
            End If

        End If

        Return sActionText

    End Function

    ''' <summary>
    ''' Reports a date only when the value contains at least two ".", two "/" or two "-" and IsDate
    ''' accepts it. The separators are tried in that order. A single "." returns False without
    ''' looking for "/" or "-", so "1.5" is treated as a number. The default return is False.
    ''' </summary>
    Private Shared Function myIsDate(ByVal sValue As String) As Boolean

        Dim iPosition As Integer
        Dim iPosition2 As Integer

        Try
            ' The second separator is searched after the first, so "1.2.3" qualifies but "1.2"
            ' does not.
            iPosition = InStr(1, sValue, ".", True)

            If iPosition > 0 Then
                iPosition2 = InStr(iPosition + 1, sValue, ".", True)
                If iPosition2 > 0 Then
                    myIsDate = IsDate(sValue)
                    Exit Function
                End If
            Else

                ' Slashes are only considered when the value contains no dot at all.
                iPosition = InStr(1, sValue, "/", True)

                If iPosition > 0 Then
                    iPosition2 = InStr(iPosition + 1, sValue, "/", True)
                    If iPosition2 > 0 Then
                        myIsDate = IsDate(sValue)
                        Exit Function
                    End If
                Else

                    iPosition = InStr(1, sValue, "-", True)

                    If iPosition > 0 Then
                        iPosition2 = InStr(iPosition + 1, sValue, "-", True)
                        If iPosition2 > 0 Then
                            myIsDate = IsDate(sValue)
                            Exit Function
                        End If
                    End If

                End If

            End If
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Each "$TEXTIMAGES$text;color;font;size;flip;height;width$TEXTIMAGEE$" block becomes an IMG
    ''' tag for getTextImage.aspx, with every part URL-encoded. Both markers are twelve characters
    ''' long.
    ''' </summary>
    Public Shared Function gsFillTextImages(ByVal oClientInfo As ClientInfo, ByVal sActionText As String) As String
        '-----------------------------------------------------------------------
        ' 
        ' Name:     gsFillTextImages(oClientInfo,sActionText)
        ' Function: Bilder in html-Code übertragen
        ' Parameter:oClientInfo      Mandanteninfo
        '           sActionText     zu belegendes String
        ' Return:   sActionText      fertiger text
        '
        ' Used:     
        '-----------------------------------------------------------------------
        Dim iPositionStart As Integer
        Dim sOptions As String
        Dim sImage As String
        Dim bSSL As Boolean
        Dim aParams() As String

        ' Same SSL switch as in gsFillBarcodes. It decides how the web root of the image URL is
        ' built.
        bSSL = (LCase(SysOptions.sOption("ForceDocumentsSSL", oClientInfo.sAppName)) = "true")

        iPositionStart = InStr(1, sActionText, "$TEXTIMAGES$")

        Do While iPositionStart > 0

            sImage = ""
            Dim iPositionEnd As Integer = InStr(1, sActionText, "$TEXTIMAGEE$")

            If iPositionEnd > 0 Then
                ' The options are the text between the twelve-character markers, split on ";".
                sOptions = Mid(sActionText, iPositionStart + 12, iPositionEnd - iPositionStart - 12)
                aParams = Split(sOptions, ";")
                ' Exactly seven parts are required. Any other count makes the whole function
                ' return an empty string, not just drop this block.
                If aParams.Length <> 7 Then
                    Return ""
                End If
                ' The parts are passed in the fixed order text, color, font, font size, flip,
                ' height, width. The height parameter is sent under the name "Heigth".
                sImage = "<IMG SRC='" & SysOptions.sWebRootName(bSSL, oClientInfo.sAppName) & "/ie50/system/printvariants/getTextImage.aspx?ClientID=" _
                & oClientInfo.sClientID & "&Text=" & gsEncodeStringURL(aParams(0)) & "&Color=" & gsEncodeStringURL(aParams(1)) & "&Font=" & gsEncodeStringURL(aParams(2)) & "&FontSize=" & gsEncodeStringURL(aParams(3)) _
                & "&Flip=" & gsEncodeStringURL(aParams(4)) & "&Heigth=" & gsEncodeStringURL(aParams(5)) & "&Width=" & gsEncodeStringURL(aParams(6)) & "'>"
                ' Textbild ersetzten
                sActionText = Left(sActionText, iPositionStart - 1) & sImage & Mid(sActionText, iPositionEnd + 12)

            Else

                ' Marker wieder entfernen
                sActionText = Left(sActionText, iPositionStart) & Mid(sActionText, iPositionStart + 12)

            End If

            ' Searching restarts from the beginning after each replacement or marker removal.
            iPositionStart = InStr(1, sActionText, "$TEXTIMAGES$")

        Loop

        Return sActionText

    End Function

    ''' <summary>
    ''' Returns one check digit for a numeric string, or an empty string when IsNumeric rejects the
    ''' value. The running sum is a table row, and each digit moves to a new row through the lookup
    ''' table.
    ''' </summary>
    Public Shared Function gsGetCheckSum(ByVal sValue As String) As String
        '-----------------------------------------------------------------------
        ' gsGetCheckSum()
        ' Name:     Prüfziffer nach Modulus 10 Doppler errechnen
        ' Parameter: sValue der zu prüfende Wert
        ' Return:   Prüfziffer
        '
        ' Used:     gsGetGTAN()
        '-----------------------------------------------------------------------

        ' Ziffernliste
        ' Siehe Definition Modulus 10 Doppler
        Dim sCheckList As String = "0946827135"
        Dim iSum As Integer
        Dim iIndex As Integer
        Dim iLen As Integer
        Dim iValue As Integer
        Dim sCheckSum As String = ""

        If IsNumeric(sValue) Then
            ' The table is doubled to 20 characters, so the index iSum + iValue + 1 (at most 9 + 9
            ' + 1 = 19) never runs past its end.
            sCheckList = sCheckList & sCheckList

            ' Länge des übergebenen Wertes ermitteln
            iLen = Len(sValue)

            ' Anfang Schleife: für alle Ziffern der zu prüfenden Zahl
            For iIndex = 1 To iLen

                ' Ziffer aus der Liste ermitteln, Ziffer entspricht
                ' der Tabellenzeile
                iValue = glCInt(Mid(sValue, iIndex, 1))
                ' Trace for "12": digit 1 gives position 0+1+1=2, which is "9". Digit 2 gives
                ' position 9+2+1=12, which is "9" again. The check digit is then (10-9) Mod 10 =
                ' 1, returned as the character "1" via Chr(48+n).
                iSum = glCInt(Mid(sCheckList, iSum + iValue + 1, 1))
            Next iIndex

            ' Prüfziffer nach Modulus 10 Doppler errechnen
            sCheckSum = CStr(Chr(48 + (10 - iSum) Mod 10))
        End If

        gsGetCheckSum = CStr(sCheckSum)

    End Function

    ''' <summary>
    ''' Rebuilds the print-form actions that stand for user attributes. It removes every previous
    ''' "$Attribute_" action, makes sure action groups 990 to 993 exist for DesignType 0, and
    ''' inserts one action per attribute/target row found. Errors are logged and rethrown.
    ''' </summary>
    Public Shared Function gbAddUserFields(ByVal oClientInfo As ClientInfo, ByVal sMemberID As String, ByVal sDesignType As String) As Boolean

        Try

            ' Action IDs for the inserted entries start at 8001 and increase by one per row, after
            ' the old attribute actions have been deleted.
            Dim iActionID As Integer = 8001
            Dim rs As Recordset
            Dim sElse As String
            Dim sSql As String
            Dim sActionGroup As String
            Dim sIsCheckbox As String
            Dim sMemberType As String

            ' The old entries are removed first so that repeated runs do not pile up duplicates
            ' under fresh IDs.
            sSql = "DELETE tdPrintFormsActions WHERE ActionText LIKE '$Attribute_%' "
            glDBExecute(oClientInfo, sSql)

            ' CheckGroups for
            ' Rechnungen Verkauf/Einkauf Position und Summe für Verkauf/Einkauf
            If Not gbDBExists(oClientInfo, "GroupID", "tdPrintFormsActionGroups", "GroupID=993 AND DesignType=0") Then
                ' The groups are only inserted when missing, so this step can be repeated.
                glDBExecute(oClientInfo, "INSERT tdPrintFormsActionGroups(GroupID,GroupDesc,DesignType) VALUES (993,'Kennzeichen Verkauf',0)")
            End If

            If Not gbDBExists(oClientInfo, "GroupID", "tdPrintFormsActionGroups", "GroupID=991 AND DesignType=0") Then
                glDBExecute(oClientInfo, "INSERT tdPrintFormsActionGroups(GroupID,GroupDesc,DesignType) VALUES (991,'Kennzeichen Einkauf',0)")
            End If

            If Not gbDBExists(oClientInfo, "GroupID", "tdPrintFormsActionGroups", "GroupID=992 AND DesignType=0") Then
                glDBExecute(oClientInfo, "INSERT tdPrintFormsActionGroups(GroupID,GroupDesc,DesignType) VALUES (992,'Kennzeichen VK-Position',0)")
            End If

            If Not gbDBExists(oClientInfo, "GroupID", "tdPrintFormsActionGroups", "GroupID=990 AND DesignType=0") Then
                glDBExecute(oClientInfo, "INSERT tdPrintFormsActionGroups(GroupID,GroupDesc,DesignType) VALUES (990,'Kennzeichen EK-Position',0)")
            End If

            ' The entities map to action groups in the loop below: 3000 and 3100 are sales
            ' document and position, 4000 and 4100 are purchase document and position.
            Dim sEntities As String = "(3000,3100,4000,4100)"

            'find attributes for Beleg/Position and Summen
            sSql = "SELECT TOP 100 tdAttributes.AttributeName,AttributeDesc, AttributeEntity , AttributeType " _
                & "FROM tdAttributeTargets , tdAttributes WHERE  tdAttributeTargets.AttributeName=tdAttributes.AttributeName  AND AttributeEntity IN " _
                & sEntities

            ' The join with tdAttributeTargets returns one row per matching target, so an
            ' attribute with several targets in these entities gets several actions. At most 100
            ' rows are read.
            rs = grsGetDBRecordsetDirect(oClientInfo, sSql)
            sSql = ""

            Try

            While Not rs.EOF

                ' Attribute type 8 is marked as a checkbox. The flag ends up as the second value
                ' in the action text.
                Select Case rs("AttributeType").lValue

                    Case 8 ' Checkbox --> bedingtes Textbaustein
                        sIsCheckbox = "1"

                    Case Else
                        sIsCheckbox = "0"

                End Select

                sActionGroup = "0"

                ' Document-level entities get member type 1 and position-level entities get 99.
                ' Any other entity gets group 0 and member type 0.
                Select Case rs.Fields("AttributeEntity").lValue

                    Case 4000
                        sActionGroup = "991" ' Einkauf
                        sMemberType = "1"

                    Case 4100
                        sActionGroup = "990" ' Einkauf-Position
                        sMemberType = "99"

                    Case 3000
                        sActionGroup = "993" ' Verkauf
                        sMemberType = "1"

                    Case 3100
                        sActionGroup = "992" ' Verkauf-Position
                        sMemberType = "99"

                    Case Else
                        sActionGroup = "0"
                        sMemberType = "0"

                End Select

                ' The resulting ActionText has the form "$Attribute_name,flag$", e.g.
                ' "$Attribute_Color,0$". Description and text are quoted by gsStr2Sql, and
                ' ShowParams is left empty.
                sElse = "INSERT tdPrintFormsActions (ActionID,MemberTypeID,ActionDesc,ActionText,ShowParams,GroupID) VALUES ( " & gsCStr(iActionID) & " ," & sMemberType

                sElse = sElse & "," & gsStr2Sql(rs.Fields("AttributeDesc").sValue) & "," & gsStr2Sql("$Attribute_" & rs.Fields("AttributeName").sValue & "," & sIsCheckbox & "$") & ",'',"
                sSql = sElse & sActionGroup & " )"
                ' Incrementing before the next row keeps the IDs unique within this run.
                iActionID = iActionID + 1
                glDBExecute(oClientInfo, sSql)

                rs.MoveNext()
            End While

            Finally
                ' The recordset is closed even when an insert throws. The outer handler then logs
                ' and rethrows.
                rs.Close()
            End Try

            Return True

        Catch ex As Exception
            ' The error is logged with the client info before being passed on to the caller.
            oClientInfo.LogSysEvent("Error in gbAddUserFields:" & vbCrLf & ex.Message)
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Duplicates one layout row of a member directly below itself. All later rows are moved down
    ''' by one, then every cell of the current row is copied into the freed row with its content,
    ''' action, alignment and parameters. Returns True only when every copy was inserted.
    ''' </summary>
    Public Shared Function gbCopySectionRow(ByVal oClientInfo As ClientInfo, ByVal sMemberID As String, ByVal sCurrRow As String, ByVal sCurrCol As String, Optional ByVal sDesignType As String = "0") As Boolean
        '-----------------------------------------------------------------------
        '
        'Name:     gbCopySectionRow(oClientInfo,sCurrRow,sCurrCol)
        'Function: copy section row in tdPrintFormsMemberContent for given member
        'Parameter:oClientInfo          Mandanteninfo
        '          sCurrRow            Zeile
        '          sCurrCol            Spalte
        '          sDesignType         Type des Layouts( 0=Druck; 1=E-Mail; 2=Web)
        'Return:   boolean
        '
        'Used:     gbPrintFormContent.ascx.vb
        '       gbMailFormContent.ascx.vb
        '       gbWebFormContent.ascx.vb
        '-----------------------------------------------------------------------

        Try

            Dim sSql As String
            Dim rs As Recordset

            ' The shift must run first, otherwise the copies would collide with the existing row
            ' at sCurrRow + 1. For example, copying row 2 of rows 1 to 4 turns rows 3 and 4 into 4
            ' and 5, and row 3 receives the copy.
            sSql = "Update tdPrintFormsMemberContent  SET Row=Row +1  WHERE Row >" & glCInt(sCurrRow) & " AND MemberID = " & glCInt(sMemberID)
            glDBExecute(oClientInfo, sSql)

            ' The cells are read by column order, so the copies are inserted in the same column
            ' order.
            sSql = "SELECT * FROM tdPrintFormsMemberContent WHERE MemberID=" & glCInt(sMemberID) & " And Row=" & glCInt(sCurrRow) & " ORDER by COL"
            rs = grsGetDBRecordsetDirect(oClientInfo, sSql)

            Try
            Do While Not rs.EOF

                ' The placeholders $1$ to $9$ are replaced one by one below. Text columns go
                ' through gsStr2Sql while numeric ones are inserted as they are.
                sSql = "INSERT tdPrintFormsMemberContent (MemberID,Row,Col,Content,ActionID,ActionText,Align,Params,CustomFieldParams) " _
                & " VALUES ($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$)"

                sSql = Replace(sSql, "$1$", gsCStr(glCInt(sMemberID)), True)
                ' The copy goes to the row immediately below the source row.
                sSql = Replace(sSql, "$2$", gsCStr(glCInt(sCurrRow) + 1), True)
                sSql = Replace(sSql, "$3$", rs("Col").lValue, True)
                sSql = Replace(sSql, "$4$", gsStr2Sql(rs("Content").sValue), True)
                sSql = Replace(sSql, "$5$", rs("ActionID").lValue, True)
                sSql = Replace(sSql, "$6$", gsStr2Sql(rs("ActionText").sValue), True)
                sSql = Replace(sSql, "$7$", gsStr2Sql(rs("Align").sValue), True)
                sSql = Replace(sSql, "$8$", gsStr2Sql(rs("Params").sValue), True)
                sSql = Replace(sSql, "$9$", gsStr2Sql(rs("CustomFieldParams").sValue), True)

                ' Inserts go explicitly to the master data source.
                If glDBExecute(oClientInfo, sSql, wfEnumDataSources.wfSQLDBMaster) > 0 Then
                    gbCopySectionRow = True
                Else
                    ' The first insert that affects no row ends the function with False. The row
                    ' shift and any earlier copies remain, and the Finally block still closes the
                    ' recordset.
                    gbCopySectionRow = False
                    Exit Function
                End If

                rs.MoveNext()

            Loop
            Finally
                ' A row without cells leaves the result at its default of False, with the later
                ' rows already moved down.
                rs.Close()
            End Try

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in gbCopySectionRow:" & vbCrLf & ex.Message)
            Throw ex
        End Try


    End Function

    ''' <summary>
    ''' Inserts a blank layout row below sCurrRow for a member. Later rows are moved down by one and
    ''' blank cells numbered from 1 up to the highest column the member uses anywhere are added. The
    ''' result is True only when every cell insert affected a row.
    ''' </summary>
    Public Shared Function gbInsertSectionRow(ByVal oClientInfo As ClientInfo, ByVal sMemberID As String, ByVal sCurrRow As String, ByVal sCurrCol As String, Optional ByVal sDesignType As String = "0") As Boolean
        '-----------------------------------------------------------------------
        '
        'Name:     gbInsertSectionRow(oClientInfo,sCurrRow,sCurrCol)
        'Function: Neue Eizeile in tdPrintFormsMemberContent für den Beleg einsetzen
        'Parameter:oClientInfo          Mandanteninfo
        '          sCurrRow            Zeile
        '          sCurrCol            Spalte
        '          sDesignType         Type des Layouts( 0=Druck; 1=E-Mail; 2=Web)
        'Return:   boolean
        '
        'Used:     gbPrintFormContent.ascx.vb
        '       gbMailFormContent.ascx.vb
        '       gbWebFormContent.ascx.vb
        '-----------------------------------------------------------------------

        Try

            Dim iCount As Integer
            Dim sSql As String
            Dim rs As Recordset
            Dim sParams As String
            Dim iMaxCol As Integer
            Dim sWhere As String

            ' Max Col Value
            sSql = "SELECT Max(Col) AS MaxCol FROM tdPrintFormsMemberContent WHERE MemberID=" & glCInt(sMemberID)
            ' The maximum column is taken over the whole member, not the current row, so the new
            ' row is as wide as the widest row.
            rs = grsGetDBRecordsetDirect(oClientInfo, sSql)

            If Not rs.EOF Then
                iMaxCol = rs.Fields("MaxCol").lValue
            Else
                iMaxCol = 0
            End If

            rs.Close()
            ' insert a row
            sSql = "Update tdPrintFormsMemberContent  SET Row=Row +1  WHERE Row >" & glCInt(sCurrRow) & " AND MemberID = " & glCInt(sMemberID)
            ' As in gbCopySectionRow, rows below are shifted before the insert so that sCurrRow +
            ' 1 is free.
            glDBExecute(oClientInfo, sSql)


            sWhere = " Row=" & glCInt(sCurrRow) & " AND Col=" & glCInt(sCurrCol) & " AND MemberID=" & glCInt(sMemberID)
            sParams = gsGetDBValue(oClientInfo, "Params", "tdPrintFormsMemberContent", sWhere)

            sParams = BasicFunctions.IIf(sDesignType = "0" Or sDesignType = "1", sParams, csDefParamsElse)
            sParams = csDefParamsElse

            ' Each new cell gets Content "&nbsp;", ActionID 0, csDefAlign and csDefParamsElse.
            ' If iMaxCol is 0, nothing is inserted and the function returns False, but the
            ' rows below are already shifted.
            For iCount = 1 To iMaxCol

                sSql = "INSERT tdPrintFormsMemberContent (MemberID,Row,Col,Content,ActionID,Align,Params)" _
                    & " VALUES ($1$,$2$,$3$,'$4$',$5$,'$6$','$7$')"

                sSql = Replace(sSql, "$1$", gsCStr(glCInt(sMemberID)), True)
                ' All new cells go into sCurrRow + 1, e.g. row 4 when inserting below row 3.
                sSql = Replace(sSql, "$2$", gsCStr(glCInt(sCurrRow) + 1), True)
                sSql = Replace(sSql, "$3$", gsCStr(iCount), True)
                sSql = Replace(sSql, "$4$", "&nbsp;", True)
                sSql = Replace(sSql, "$5$", "0", True)
                sSql = Replace(sSql, "$6$", csDefAlign, True)
                sSql = Replace(sSql, "$7$", sParams, True)

                ' The first insert that affects no row returns False immediately. Cells already
                ' inserted and the shifted rows stay in place.
                If glDBExecute(oClientInfo, sSql, wfEnumDataSources.wfSQLDBMaster) > 0 Then
                    gbInsertSectionRow = True
                Else
                    gbInsertSectionRow = False
                    Exit Function
                End If

            Next

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in gbInsertSectionRow:" & vbCrLf & ex.Message)
            Throw ex
        End Try


    End Function

    ''' <summary>
    ''' Removes every cell of one layout row of a member and then moves all later rows up by one, so
    ''' row numbers stay contiguous. For example, deleting row 3 of rows 1 to 5 turns rows 4 and 5
    ''' into 3 and 4.
    ''' </summary>
    Public Shared Function gbDeleteSectionRow(ByVal oClientInfo As ClientInfo, ByVal sMemberID As String, ByVal sCurrRow As String, ByVal sCurrCol As String) As Boolean
        '-----------------------------------------------------------------------
        '
        'Name:     gbDeleteSectionRow(oClientInfo,sCurrentRow)
        'Function: Zeile in tdPrintFormsMemberContent für den Beleg löschen
        'Parameter:oClientInfo           Mandanteninfo
        '          sCurrRow            Zeile
        '          sCurrCol            Spalte
        'Return:   boolean
        '
        'Used:     gbPrintFormContent.ascx.vb
        '       gbMailFormContent.ascx.vb
        '       gbWebFormContent.ascx.vb
        '-----------------------------------------------------------------------

        Try

            Dim sSql As String

            ' The result is True only when the delete removed at least one cell. Otherwise it
            ' stays at its default of False.
            sSql = "DELETE tdPrintFormsMemberContent  WHERE Row= " & glCInt(sCurrRow) & " AND MemberID=" & glCInt(sMemberID)
            If glDBExecute(oClientInfo, sSql) > 0 Then
                gbDeleteSectionRow = True
            End If

            ' The shift runs even when nothing was deleted, so calling this for an empty row
            ' number still closes the gap above the later rows.
            sSql = "Update tdPrintFormsMemberContent  SET Row=Row -1  WHERE Row >" & glCInt(sCurrRow) & " AND MemberID = " & glCInt(sMemberID)
            glDBExecute(oClientInfo, sSql)

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in gbDeleteSectionRow:" & vbCrLf & ex.Message)
            Throw ex

        End Try
    End Function

#End Region

#End Region

End Class
#End If
