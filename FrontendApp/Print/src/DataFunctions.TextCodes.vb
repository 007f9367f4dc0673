Option Strict Off
Option Explicit On

Imports dorrador.Sys.Xml
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Public

Partial Public Class DataFunctions


#Region "Members"

#End Region

#Region "Custom Functions"

    ''' <summary>
    ''' Decides whether a field is shown based on date windows in the parameter string. It returns
    ''' True when "DateON" is missing or "false", or when "ShowDate" is empty. Otherwise it returns
    ''' True if today falls inside any listed window and False if none match. Any error is logged
    ''' and rethrown.
    ''' </summary>
    Private Function mbCheckOtherFieldDisplay(ByRef sAktParams As String) As Boolean

        Dim asAnd() As String
        Dim dtFrom As Date
        Dim dtTill As Date
        Dim dtNow As Date
        Dim nNoDateMatch As Integer = 1
        Dim nCurrentDay As Integer
        Dim nActualYear As String
        Dim nToMonth As Integer
        Dim nToDay As Integer
        Dim nFromDay As Integer
        Dim nToMonthOrDay As Integer
        Dim nFromMonthOrDay As Integer
        Dim i As Integer
        Dim sFrom As String
        Dim sTill As String
        Dim sDateON As String
        Dim sShowDate As String

        Try

            sDateON = ToolFunctions.gsGetTagValue(sAktParams, "DateON")

            ' Date filtering is opt-in. Any "DateON" value other than "false" or empty turns it
            ' on.
            If sDateON = "false" Or sDateON = "" Then
                mbCheckOtherFieldDisplay = True
                Exit Function
            End If

            ' Only the current year is taken from today. Each window part is completed with this
            ' year (or the next) before it is converted, so the windows repeat every year.
            dtNow = System.DateTime.Today
            nActualYear = gsCStr(DatePart("yyyy", dtNow))
            nToMonth = glCInt(DatePart("m", dtNow))
            nCurrentDay = glCInt(DatePart("d", dtNow))
            sShowDate = ToolFunctions.gsGetTagValue(sAktParams, "ShowDate")

            If sShowDate = "" Then
                mbCheckOtherFieldDisplay = True
                Exit Function
            End If

            ' Windows are joined with "+". For example, three windows give UBound 2, so
            ' nNoDateMatch is 3 and the loop runs three times.
            asAnd = Split(sShowDate, "+")
            nNoDateMatch = UBound(asAnd) + 1
            For i = 0 To nNoDateMatch - 1

                ' Each window must contain "-" and each side must contain "." or indexing element
                ' 1 throws. That exception goes to the Catch, where it is logged and rethrown.
                sFrom = Split(asAnd(i), "-")(0)
                sTill = Split(asAnd(i), "-")(1)

                nFromMonthOrDay = glCInt(Split(sFrom, ".")(0))
                nToMonthOrDay = glCInt(Split(sTill, ".")(0))

                nFromDay = glCInt(Split(sFrom, ".")(1))
                nToDay = glCInt(Split(sTill, ".")(1))

                ' A start that is later than the end in the same year marks a window that crosses
                ' the year end. In that case the end is dated in the following year.
                If gdtCDate(sFrom & "." & nActualYear) > gdtCDate(sTill & "." & nActualYear) Then

                    dtFrom = gdtCDate(sFrom & "." & nActualYear)
                    dtTill = gdtCDate(sTill & "." & gsCStr(glCInt(nActualYear) + 1))

                Else

                    dtFrom = gdtCDate(sFrom & "." & nActualYear)
                    dtTill = gdtCDate(sTill & "." & nActualYear)

                End If

                ' The comparison is inclusive at both ends. The first matching window ends the
                ' search with True.
                If dtFrom <= dtNow And dtNow <= dtTill Then

                    mbCheckOtherFieldDisplay = True
                    Exit Function
                End If

                ' This is reset to False after each window that does not match, so the result
                ' stays False only when the loop finishes without a match.
                mbCheckOtherFieldDisplay = False

            Next

        Catch ex As Exception

            ' The exception is logged and then rethrown, so the caller still sees the failure.
            moClientInfo.LogSysEvent("Error in SysPrint.mbCheckOtherFieldDisplay:" & vbCrLf & ex.Message)
            Throw ex

        End Try

    End Function

    ''' <summary>
    ''' gets the datacode data (datacdoe is the part between $ $)
    ''' </summary>
    ''' <param name="sText"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' The recursive function is needed, because
    ''' if there is more than one datacode with more than one data (look datacode for more information),
    ''' there are more than one!!!! data list in one list
    ''' we check every $ gsCode $ and we seperate the
    ''' </remarks>
    Private Function msInsertData(ByVal sText As String) As String

        ' The text is scanned left to right. Each pair of "$" characters is replaced by the value
        ' that msGetDataCodeData returns for the code between them.
        Dim nStart As Integer
        Dim nEnd As Integer
        Dim sDataCode As String
        Dim sCode As String

        nStart = InStr(1, sText, "$", False)

        If nStart = 0 Then
            msInsertData = sText
        Else
            ' The search for the closing "$" starts after the opening one. With "$$" the code is
            ' an empty string, and that empty string is still passed to msGetDataCodeData.
            nEnd = InStr(nStart + 1, sText, "$", False)

            If nEnd <> 0 Then
                sCode = Mid(sText, nStart + 1, nEnd - nStart - 1)

                'Insert DataValue for gsCode
                sDataCode = msGetDataCodeData(sCode)

            Else
                'DataCode without ending $
                sDataCode = "DataCodeError: missing $"
                ' An unclosed "$" cuts the result off there. The text before it is kept, followed
                ' by the error marker, and everything after the "$" is dropped.
                msInsertData = Mid(sText, 1, nStart - 1) & sDataCode
                Exit Function
            End If

            If Len(sText) > nEnd Then
                ' The rest of the text after the closing "$" is processed recursively. For
                ' example, "A$x$B$y$" becomes "A" & data(x) & msInsertData("B$y$"), which gives
                ' "A", data(x), "B", data(y).
                msInsertData = Mid(sText, 1, nStart - 1) & sDataCode & msInsertData(Mid(sText, nEnd + 1))
            Else
                msInsertData = Mid(sText, 1, nStart - 1) & sDataCode
            End If

        End If

    End Function

    ''' <summary>
    ''' This is the public entry point for the "§…§" query replacement in msExecuteSQL.
    ''' </summary>
    Public Function gsExecuteSQL(ByVal sText As String) As String

        Return msExecuteSQL(sText)

    End Function

    ''' <summary>
    ''' resolves an SQL Statement in Form §Fields;Table;Condition§
    ''' </summary>
    ''' <param name="sText"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function msExecuteSQL(ByVal sText As String) As String

        ' The first "§Fields;Table;Condition§" marker is turned into a SELECT. Its place is taken
        ' by every result value joined with commas, and the rest of the text is handled
        ' recursively.
        Dim nStart As Integer
        Dim nEnd As Integer
        Dim sTemp As String
        Dim sSearch As String
        Dim oRs As Recordset = Nothing
        Dim nLen As Integer
        Dim i As Integer
        Dim sStatement As String

        sTemp = ""

        nStart = InStr(1, sText, "§", False)

        If nStart = 0 Then
            msExecuteSQL = sText
            Exit Function
        End If

        nEnd = InStr(nStart + 1, sText, "§", False)

        ' When no closing "§" exists, nEnd is 0 and nLen is negative, so the semicolon check is
        ' skipped.
        nLen = nEnd - nStart

        If nLen > 0 Then

            ' A marker that mlCountChar finds to hold fewer than two semicolons is treated as not
            ' being a query. nEnd is set to 0 so the text is returned unchanged.
            If mlCountChar(Mid(sText, nStart + 1, nLen), ";", True) < 2 Then
                nEnd = 0
            End If

        End If

        If nEnd <> 0 Then

            sStatement = Mid(sText, nStart + 1, nEnd - nStart - 1)

            ' From here until On Error GoTo 0, a failing statement is skipped instead of raised.
            ' If the query itself fails, oRs stays Nothing and the marker is replaced by an empty
            ' string.
            On Error Resume Next

            sStatement = Replace(sStatement, """", "'", True)
            sStatement = Replace(sStatement, "&nbsp;", " ", False)

            ' Outside in-house applications, a statement that mentions "wfGlobal" clears
            ' mbDecodeSQL so the query is not run.
            If Not SysOptions.bInhouse(moClientInfo.sAppName) Then
                If InStr(1, sStatement, "wfGlobal", CompareMethod.Text) > 0 Then
                    mbDecodeSQL = False
                End If
            End If

            If InStr(1, (Replace(sStatement, moClientInfo.oClientProperties.sCurrentDatabase(False), "", True)), "wfUser", CompareMethod.Text) > 0 Then
                mbDecodeSQL = False
            End If

            ' The check is a case-insensitive substring test, so any occurrence of these words in
            ' fields, table or condition blocks the query.
            If InStr(1, sStatement, "DELETE", CompareMethod.Text) > 0 Or
                   InStr(1, sStatement, "INSERT", CompareMethod.Text) > 0 Then
                mbDecodeSQL = False
            End If

            sStatement = Replace(sStatement, "amp;", "", True)
            sStatement = Replace(sStatement, "&lt;", "<", True)
            sStatement = Replace(sStatement, "&gt;", ">", True)

            ' The three parts are placed into a fixed shape. For example, "Name;Customers;Id=5"
            ' becomes "SELECT Name FROM <current database>..Customers WHERE Id=5".
            sSearch = "SELECT " & Split(sStatement, ";")(0) & " FROM " & moClientInfo.oClientProperties.sCurrentDatabase(False) & ".." & Split(sStatement, ";")(1) & " WHERE " & Split(sStatement, ";")(2)

            ' The query runs only while mbDecodeSQL is True. Otherwise oRs stays Nothing and the
            ' marker becomes an empty string.
            If mbDecodeSQL = True Then
                oRs = DataMethods.grsGetDBRecordsetDirect(moClientInfo, sSearch)
            End If

            On Error GoTo 0

        Else
            ' With no usable marker, the whole text is returned as is, including any later "§"
            ' markers.
            msExecuteSQL = sText
            Exit Function
        End If

        If Not (oRs Is Nothing) Then

            Do While Not oRs.EOF

                For i = 0 To oRs.Fields.Count - 1

                    ' Fields and rows share the same comma separator. For example, two rows with
                    ' two fields each give "a,b,c,d", so row boundaries are not kept.
                    sTemp = sTemp & BasicFunctions.IIf(Not sTemp = "", ",", "") & oRs.Fields(i).sValue

                Next

                oRs.MoveNext()
            Loop

            oRs.Close()

        End If

        If Len(sText) > nEnd Then
            ' The text after the marker is processed recursively, so every valid "§" marker in the
            ' text is resolved.
            msExecuteSQL = Mid(sText, 1, nStart - 1) & sTemp & msExecuteSQL(Mid(sText, nEnd + 1))
        Else
            msExecuteSQL = Mid(sText, 1, nStart - 1) & sTemp
        End If

    End Function

    ''' <summary>
    ''' function reads global params from a string Datacode |XY=123|
    ''' and stores the values in Global Field values (ToleranceFactor etc.)
    ''' </summary>
    ''' <param name="sText"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function msSearchGlobalParams(ByVal sText As String) As String

        ' The first "|Name=Value|" marker sets the matching layout or debug member, is removed
        ' from the text, and the rest is processed recursively.
        Dim nStart As Integer
        Dim nEnd As Integer
        Dim sTemp As String
        Dim sParam As String
        Dim sGlobal As String
        Dim sGlobalValue As String

        sTemp = ""

        nStart = InStr(1, sText, "|", False)

        If nStart = 0 Then
            msSearchGlobalParams = sText
            Exit Function
        End If

        nEnd = InStr(nStart + 1, sText, "|", False)

        ' A missing closing "|" returns the text unchanged.
        If nEnd <> 0 Then
            sParam = Mid(sText, nStart + 1, nEnd - nStart - 1)
            'nörglerFehler: Error On Resume aufgefangen
            On Error Resume Next
            sParam = Replace(sParam, """", "'", True)
            ' A segment without "=" is not a parameter. The whole text is returned unchanged, and
            ' later markers are not examined.
            If InStr(1, sParam, "=", CompareMethod.Text) = 0 Then
                msSearchGlobalParams = sText
                Exit Function
            End If
            sParam = Replace(sParam, "&nbsp;", "", False)
            ' Only the text between the first and second "=" becomes the value. In "A=1=2", the
            ' value is "1".
            sGlobal = Split(sParam, "=")(0)
            sGlobalValue = Split(sParam, "=")(1)
            'If sParam is no Global Parameter
            If sGlobal = "" Or sGlobalValue = "" Then
                msSearchGlobalParams = sText
                Exit Function
            End If
            ' When mbDecodeGlobalValues is False, no member is set, but a well-formed marker is
            ' still removed from the text.
            If mbDecodeGlobalValues Then

                Select Case sGlobal
                    Case "AutoPB"
                        mbUseAutoPB = gbCBool(sGlobalValue)
                    Case "PBFactor"
                        mnToleranceFactor = myVal(Replace(sGlobalValue, ",", ".", True))
                    Case "BRFactor"
                        mnBRToleranceFactor = myVal(Replace(sGlobalValue, ",", ".", True))
                    Case "DefaultFontHeight"
                        msFormSTDFontSize = sGlobalValue
                    Case "FontFamily"
                        msFormFontFamily = sGlobalValue
                    Case "CharWidth"
                        nCharWith = myVal(sGlobalValue)
                    Case "CharRowHeigth"
                        nCharRowHeight = myVal(sGlobalValue)
                    Case "PBBlockCalc"
                        mbPBBlockCalc = gbCBool(sGlobalValue)
                    Case "FooterPB"
                        mbFooterPB = gbCBool(sGlobalValue)
                    Case "HeaderPB"
                        mbHeaderPB = gbCBool(sGlobalValue)
                    Case "ReplaceCHR32"
                        mbReplaceCHR32 = gbCBool(sGlobalValue)
                    Case "HeightCalcWithTR"
                        mbHeightCalcWithTR = gbCBool(sGlobalValue)
                    Case "MinOneRow"
                        mbMinOneRow = gbCBool(sGlobalValue)
                    Case "HeightCalcWithDiv"
                        mbHeightCalcWithDiv = gbCBool(sGlobalValue)
                    Case "UseAlternateDivCount"
                        mbUseAlternateDivCount = gbCBool(sGlobalValue)
                    Case "BrowserHeightCalc"
                        mbBrowserHeightCalc = gbCBool(sGlobalValue)
                    Case "PdfHeightCalc"
                        mbPdfHeightCalc = gbCBool(sGlobalValue)
                    ' "Debug" turns on both debug flags, while "CustomDebug" sets only
                    ' mbCustomDebug.
                    Case "Debug"
                        mbDebug = gbCBool(sGlobalValue)
                        mbCustomDebug = gbCBool(sGlobalValue)
                    Case "CustomDebug"
                        mbCustomDebug = gbCBool(sGlobalValue)
                    Case "FirstPageStartHeight"
                        mdFirstPageStartHeight = gdCDbl(sGlobalValue)
                    Case "LittleCharTolerance"
                        mlLittleCharTolerance = glCInt(sGlobalValue)
                    Case "CalcUserText"
                        mbCalcUserText = gbCBool(sGlobalValue)
                    Case "ForceIE6PB"
                        mbForceIE6PB = gbCBool(sGlobalValue)
                    ' An unknown name leaves the whole remaining text as it is, so a literal "|"
                    ' pair such as table text is kept.
                    Case Else
                        msSearchGlobalParams = sText
                        Exit Function
                End Select
            End If
        Else
            msSearchGlobalParams = sText
            Exit Function
        End If

        If Len(sText) > nEnd Then
            ' Recognised markers are replaced by the empty sTemp. For example,
            ' "a|FontFamily=Arial|b" sets msFormFontFamily to "Arial" and returns "ab".
            msSearchGlobalParams = Mid(sText, 1, nStart - 1) & sTemp & msSearchGlobalParams(Mid(sText, nEnd + 1))
        Else
            msSearchGlobalParams = Mid(sText, 1, nStart - 1) & sTemp
        End If

    End Function

#End Region

End Class
