' Reads and formats values from the report body recordset for printing, tracks group changes and
' data-driven page breaks, looks up footer texts and builds a payment slip coding line. Shared
' state ties the methods together: moBodyRs is the default cursor, moColFunctionValues holds
' running sums and last-seen values keyed by field name, and mbReportDataCodePB is raised when a
' page break is due. Several methods look ahead by moving the cursor forward and back, so callers
' rely on them leaving it on the current record. mbCheckRsEof detects the last record by probing
' past it.
Imports dorrador.BusinessTasks.Reporting
Imports dorrador.Sys
Imports dorrador.Sys.Main

Partial Public Class DataFunctions

    ''' <summary>
    ''' Returns True when the next record's group value differs from msRptGroupValue. It stays False
    ''' when no group field name is set.
    ''' </summary>
    Private Function mbCheckGroupChange() As Boolean
        Dim sNextValue As String

        If msRptGroupName <> "" Then
            ' The first call seeds the stored group value from the current record.
            If msRptGroupValue = "" Then msRptGroupValue = moBodyRs(msRptGroupName).sValue
            ' The end state is captured before the probe because mbCheckRsEof itself moves the
            ' cursor.
            Dim bAtEnd As Boolean = moBodyRs.EOF
            If mbCheckRsEof(moBodyRs) Then
                ' mbCheckRsEof left the cursor past the last record, so step back unless it
                ' stood there already.
                If Not bAtEnd Then moBodyRs.MovePrevious()
                sNextValue = ""
            Else
                ' Peek at the next record's group value, then step back so the caller stays on the
                ' current row.
                moBodyRs.MoveNext()
                sNextValue = Tools.gsCStr(moBodyRs(msRptGroupName).Value)
                moBodyRs.MovePrevious()
            End If

            ' At the last record sNextValue is "", so a change is reported whenever a group value
            ' is stored, which closes the final group.
            If sNextValue <> msRptGroupValue Then
                mbCheckGroupChange = True
            End If
        End If
    End Function
    ''' <summary>
    ''' sName is either a plain field or an OP[field] form; because it is ByRef, the caller's
    ''' variable receives the stripped name. lFormatNum picks the output format.
    ''' </summary>
    Private Function msGetRsValue(ByRef sName As String, Optional ByRef rs As Data.Recordset = Nothing, Optional ByRef lFormatNum As Integer = 0) As String
        Dim lKeyPos As Integer
        Dim oFld As Data.Field
        Dim vntFldValue As Object
        Dim sOp As String
        ' Keeps the untouched input, since sName is rewritten below and CHECKPAGEBREAK reads the
        ' text after "=" from this copy.
        Dim sValue As String = sName

        Try
            If rs Is Nothing Then rs = moBodyRs
            lKeyPos = InStr(1, sName, "[")
            If lKeyPos > 0 Then
                ' For "REPORTSUM[Amount]", sOp becomes "REPORTSUM" and sName becomes "Amount".
                sOp = UCase(Left(sName, lKeyPos - 1))
                sName = Replace(Mid(sName, lKeyPos + 1), "]", "")
                Select Case sOp
                    ' Both sum operators add the current record's value to the running total kept
                    ' for that field.
                    Case "REPORTSUM"
                        Call mbAddToSumValue(sName, rs(sName).Value)
                    Case "GROUPESUM"
                        Call mbAddToSumValue(sName, rs(sName).Value)
                    Case "CHECKPAGEBREAK"
                        Dim lEqualPos As Integer
                        Dim sReportcode As String

                        lEqualPos = InStr(1, sValue, "=")
                        If lEqualPos > 0 Then
                            Try
                                sReportcode = Mid(sValue, lEqualPos + 1)
                            Catch ex As Exception
                                sReportcode = "-1"
                            End Try
                            ' Cuts sName back to the part before "=" so it names the field to
                            ' compare.
                            sName = Left(sName, Tools.InStr(1, sName, "=", True) - 1)
                        Else
                            sReportcode = "-1"
                        End If
                        ' The flag is only raised when the field matches the code and
                        ' AbsolutePosition is greater than 0.
                        If UCase(rs(sName).sValue) = Tools.Replace(UCase(sReportcode), """", "", True) And rs.AbsolutePosition > 0 Then
                            mbReportDataCodePB = True
                        End If

                    ' The first sighting stores the field value; later records that differ raise
                    ' the flag and replace the stored value. For values A, A, B the flag is set at
                    ' B, and B becomes the new reference.
                    Case "CHECKDIFFERENCEPAGEBREAK"
                        If Not mbIsInCol(sName) Then
                            moColFunctionValues.Add(rs(sName).sValue, sName)
                        End If
                        If UCase(rs(sName).sValue) <> UCase(Tools.gsCStr(moColFunctionValues.Item(sName))) And rs.AbsolutePosition > 0 Then
                            mbReportDataCodePB = True
                            moColFunctionValues.Remove(sName)
                            moColFunctionValues.Add(rs(sName).sValue, sName)
                        End If
                    Case Else
                End Select
                ' Any bracketed name yields text only on the last record. There the probe has left
                ' the cursor past the end, so it steps back and overwrites the field with the
                ' stored total; on other records mbCheckRsEof restores the cursor and "" is
                ' returned.
                oFld = rs(sName)
                If mbCheckRsEof(rs) Then
                    rs.MovePrevious()
                    oFld.Value = msGetSumValue(sName)
                Else
                    Return ""
                End If
            Else
                oFld = rs(sName)
            End If

            Dim bIsText As Boolean
            Dim bIsNumeric As Boolean
            Dim bIsDate As Boolean

            ' A DBNull field returns "" before any formatting.
            If Not IsDBNull(oFld.Value) Then

                ' Dates count as text too, so format 3 applies to them; every other non-text type
                ' is treated as numeric.
                Select Case oFld.Type
                    Case Tools.wfEnumDataTypes.wfText
                        bIsText = True
                    Case Tools.wfEnumDataTypes.wfDate
                        bIsDate = True
                        bIsText = True
                    Case Else
                        bIsNumeric = True

                End Select
            Else
                Return ""
            End If
            vntFldValue = oFld.sValue
            ' Formats: 0 is a plain string; 1 and 2 give an integer or two decimals for numeric
            ' fields; 3 formats dates; 4 and 5 are like 2 and 1 but blank on zero; 6 leaves the
            ' value; 7 truncates, e.g. Fix(-3.7) is -3; 8 keeps the last two characters of the
            ' two-decimal form; 9 turns commas into dots and drops apostrophes.
            Select Case lFormatNum
                Case 0
                    vntFldValue = Tools.gsCStr(vntFldValue)
                Case 1
                    If bIsNumeric Then
                        vntFldValue = Tools.gsCStr(Tools.glCInt(vntFldValue))
                    End If
                Case 2
                    If bIsNumeric Then
                        vntFldValue = Tools.gsFormatNumber(Tools.gcCCur(vntFldValue), 2)
                    End If
                Case 3
                    If bIsText Then
                        vntFldValue = Tools.gsFormatDate(Tools.gdtCDate(vntFldValue))
                    End If
                Case 4
                    vntFldValue = IIf(Tools.gcCCur(vntFldValue) = 0, "", Tools.gsFormatNumber(Tools.gcCCur(vntFldValue), 2))
                Case 5
                    vntFldValue = IIf(Tools.glCInt(vntFldValue) = 0, "", Tools.gsCStr(Tools.glCInt(vntFldValue)))
                Case 6

                Case 7
                    vntFldValue = Tools.gsCStr(Fix(Tools.gcCCur(vntFldValue)))
                Case 8
                    vntFldValue = Tools.gsFormatNumber(Tools.gcCCur(vntFldValue), 2)
                    vntFldValue = Right(Tools.gsCStr(vntFldValue), 2)
                Case 9
                    vntFldValue = Tools.Replace(Tools.gsCStr(vntFldValue), ",", ".", True)
                    vntFldValue = Tools.Replace(Tools.gsCStr(vntFldValue), "'", "", True)
                Case Else
                    vntFldValue = Tools.gsCStr(vntFldValue)
            End Select
            Return Tools.gsCStr(vntFldValue)

        Catch ex As Exception
            msGetRsValue = ""
            moClientInfo.LogSysEvent("Error is msGetRsValue")
        End Try
    End Function

    ''' <summary>
    ''' The first value is stored as given, and later values are added as currency. Collection items
    ''' cannot be replaced, so the entry is removed and re-added; 10 then 5.5 gives 15.5.
    ''' </summary>
    Private Function mbAddToSumValue(ByRef sName As String, ByRef vntValue As Object) As Boolean
        Dim vntSum As Object

        If mbIsInCol(sName) Then
            vntSum = moColFunctionValues.Item(sName)
            moColFunctionValues.Remove(sName)
            moColFunctionValues.Add(Tools.gcCCur(vntSum) + Tools.gcCCur(vntValue), sName)
        Else
            moColFunctionValues.Add(vntValue, sName)
        End If
        mbAddToSumValue = True
    End Function

    ''' <summary>
    ''' Returns "" when no entry exists for the name.
    ''' </summary>
    Private Function msGetSumValue(ByRef sName As String) As String

        If mbIsInCol(sName) Then
            msGetSumValue = Tools.gsCStr(moColFunctionValues.Item(sName))
        Else
            msGetSumValue = ""
        End If

    End Function

    ''' <summary>
    ''' Detects the key by reading it, because Collection.Item throws on a missing key.
    ''' </summary>
    Private Function mbIsInCol(ByRef sName As String) As Boolean
        Dim vntTmp As Object

        Try
            vntTmp = moColFunctionValues.Item(sName)
            mbIsInCol = True
        Catch ex As Exception
            mbIsInCol = False
        End Try
    End Function

    ''' <summary>
    ''' Probes by stepping forward and reading field 0. On success the cursor is restored and False
    ''' is returned; if any step fails, the result is True and the cursor stays where the failure
    ''' left it, so callers must step back themselves.
    ''' </summary>
    Private Function mbCheckRsEof(ByRef rs As Data.Recordset) As Boolean
        On Error GoTo eofError
        Dim vntTmp As Object

        rs.MoveNext()
        vntTmp = rs(0).Value
        rs.MovePrevious()
        mbCheckRsEof = False
ExitHandler:
        Exit Function

eofError:
        mbCheckRsEof = True
        GoTo ExitHandler
    End Function

    ''' <summary>
    ''' In DataView mode the text is returned unchanged, markers included.
    ''' </summary>
    Private Function msReplaceReportingCodes(ByVal sText As String) As String
        Dim lStartPos As Integer
        Dim lEndPos As Integer
        Dim sEntity As String

        If glDataSourceMode = wfDesignModeEnum.DataView Then Return sText
        'ReportEntity aus Brief entfernen
        lStartPos = InStr(1, sText, "$entity")
        If lStartPos > 0 Then
            ' For "Hi $entityOrder$ X", sEntity is "Order" and every "$entityOrder$" is removed,
            ' leaving "Hi  X".
            lStartPos = lStartPos + 7
            lEndPos = Tools.InStr(lStartPos, sText, "$", True)
            sEntity = Mid(sText, lStartPos, lEndPos - lStartPos)
            sText = Replace(sText, "$entity" & sEntity & "$", "")
        End If
        ' "checkboxchecked" must go first; removing "checkbox" first would leave a stray
        ' "checked".
        sText = Replace(sText, "checkboxchecked", "")
        'checkbox
        sText = Replace(sText, "checkbox", "")
        Return sText
    End Function

    ''' <summary>
    ''' Returns the description of the lPos-th (1-based) group footer item, or "" when lPos is out
    ''' of range.
    ''' </summary>
    Private Function msGetGroupFooterField(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByRef oRpt As wfIRptInterface.IRptInterface, ByVal sParams As String, ByVal vntGroupval As Object, ByVal lPos As Integer) As String

        Dim oRptFooter As wfIRptInterface.clsRptFooter
        Dim lCurrentCount As Integer
        Dim oRptFooterItem As wfIRptInterface.clsRptFooterItem

        msGetGroupFooterField = ""
        oRptFooter = oRpt.goGetRptGroupFooter(oClientInfo, sParams, vntGroupval)
        With oRptFooter

            For Each oRptFooterItem In .gcolGetItems
                lCurrentCount = lCurrentCount + 1
                If lCurrentCount = lPos Then
                    msGetGroupFooterField = oRptFooterItem.sDesc
                End If
            Next oRptFooterItem

        End With
        oRptFooter = Nothing
    End Function
    Private Function msGetRptFooterField(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByRef oRpt As wfIRptInterface.IRptInterface, ByVal sParams As String, ByVal lPos As Integer) As String
        Dim sKey As String
        Dim oRptFooter As wfIRptInterface.clsRptFooter
        Dim lCurrentCount As Integer
        Dim oRptFooterItem As wfIRptInterface.clsRptFooterItem

        sKey = ""
        msGetRptFooterField = ""
        ' Calls goGetRptFooter repeatedly until sKey is "" after a call. lCurrentCount is not
        ' reset between footer blocks, so lPos counts items across all blocks in order.
        Do
            oRptFooter = oRpt.goGetRptFooter(oClientInfo, sParams, sKey)
            If Not oRptFooter Is Nothing Then
                If oRptFooter.gcolGetItems.Count > 0 Then
                    With oRptFooter

                        For Each oRptFooterItem In .gcolGetItems
                            lCurrentCount = lCurrentCount + 1
                            If lCurrentCount = lPos Then
                                ' A match is appended to any earlier one, separated by "<br>".
                                msGetRptFooterField = msGetRptFooterField & IIf(msGetRptFooterField <> "", "<br>", "") & oRptFooterItem.sDesc
                            End If
                        Next oRptFooterItem

                    End With
                End If
            End If
        Loop Until sKey = ""
        oRptFooter = Nothing
    End Function

    ''' <summary>
    ''' Returns the first field whose name contains RPTGROUP in any case, or "" when there is none.
    ''' </summary>
    Private Function msGetGroupFieldName() As String
        Dim oFld As Data.Field

        msGetGroupFieldName = ""
        For Each oFld In moBodyRs.Fields
            If InStr(1, UCase(oFld.Name), "RPTGROUP") > 0 Then
                msGetGroupFieldName = oFld.Name
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Accepts a field name, a bracketed name such as "[Amount]", or a zero-based ordinal. With 5
    ''' fields, "3" is True and "5" is False.
    ''' </summary>
    Private Function mbCheckRsField(ByVal sFieldName As String, Optional ByRef rs As Data.Recordset = Nothing) As Boolean
        Dim oFld As Data.Field
        Dim lKeyPos1 As Integer
        Dim lKeyPos2 As Integer
        Dim lFieldPos As Integer

        If rs Is Nothing Then rs = moBodyRs

        'Mit [ und ] kennzeichnen ob das ein Entity ist. Wenn das der Fall ist, sollte das vorher abgefragt werden.
        'Drum hier checken ob die Eckklammern dran sind. Wenn ja, muss die Klammer aus sFieldName enfernt werden
        lKeyPos1 = InStr(1, sFieldName, "[")
        If lKeyPos1 > 0 Then
            lKeyPos2 = InStr(1, sFieldName, "]")
            If lKeyPos2 > 0 Then sFieldName = Mid(sFieldName, lKeyPos1 + 1, lKeyPos2 - lKeyPos1 - 1)
        End If
        If Not Tools.IsNumeric(sFieldName) Then
            For Each oFld In rs.Fields
                ' Names are compared case-insensitively.
                If UCase(oFld.Name) = UCase(sFieldName) Then
                    mbCheckRsField = True
                    Exit For
                End If
            Next
        Else
            lFieldPos = CInt(sFieldName)
            mbCheckRsField = (lFieldPos >= 0) And (lFieldPos <= rs.Fields.Count - 1)
        End If
    End Function

    ''' <summary>
    ''' Checks only moBodyRs by reading the field; any error jumps past the assignment and leaves
    ''' the result False.
    ''' </summary>
    Private Function mbCheckRsFieldFast(ByVal sFieldName As String) As Boolean
        On Error GoTo ExitHandler
        Dim vntValue As Object

        If Tools.IsNumeric(sFieldName) Then
            vntValue = moBodyRs.Fields(CInt(sFieldName)).Value
        Else
            vntValue = moBodyRs.Fields(sFieldName).Value
        End If
        mbCheckRsFieldFast = True
ExitHandler:
        Exit Function
    End Function

    ''' <summary>
    ''' Builds "01", the amount padded to 10 digits, a checksum, then "&gt;", the reference number,
    ''' "+ ", the member code and a final "&gt;".
    ''' </summary>
    Private Function msBuildBESRCode() As String
        Dim lHyphen1 As Integer
        Dim lHyphen2 As Integer
        Dim lLenMember As Integer
        Dim sBESR As String
        Dim sPttAccount As String
        Dim s2Code As String
        Dim s3Code As String
        Dim s4Code As String
        Dim sMember As String
        Dim sRefNumber As String
        Dim sAmount As String

        sBESR = gsGetGeneralPropertyDefault(moClientInfo, "BESR_pc_account", "", moClientInfo.oClientProperties.lDivisionNr)
        sPttAccount = gsGetGeneralPropertyDefault(moClientInfo, "PTT_account", "", moClientInfo.oClientProperties.lDivisionNr)
        sMember = gsGetGeneralPropertyDefault(moClientInfo, "BESR_member", "", moClientInfo.oClientProperties.lDivisionNr)
        lLenMember = Tools.glCInt(gsGetGeneralPropertyDefault(moClientInfo, "RefNumberSize", "", moClientInfo.oClientProperties.lDivisionNr))
        lHyphen1 = Tools.InStr(1, sMember, "-", True)
        lHyphen2 = Tools.InStr(lHyphen1 + 1, sMember, "-", True)
        'Links Kode 01 zuweisen
        If lHyphen2 > 0 And lHyphen1 > 0 Then
            s2Code = Left(sMember, 2)
            s3Code = IIf(lHyphen2 - lHyphen1 > 0, Mid(sMember, lHyphen1 + 1, lHyphen2 - lHyphen1 - 1), "")
            s4Code = Right(sMember, 1)
        Else
            s2Code = "01"
            s3Code = sMember
            s4Code = gsGetCheckSum(sMember)
        End If
        sPttAccount = gsGetGeneralPropertyDefault(moClientInfo, "PTT_account", "", moClientInfo.oClientProperties.lDivisionNr)
        sMember = gsGetGeneralPropertyDefault(moClientInfo, "BESR_member", "", moClientInfo.oClientProperties.lDivisionNr)
        lLenMember = Tools.glCInt(gsGetGeneralPropertyDefault(moClientInfo, "RefNumberSize", "", moClientInfo.oClientProperties.lDivisionNr))
        sAmount = msAddNodeProp("ORDERSUMGROSS", oDynOrderMember, 2)
        ' Separators are stripped, so "1'234.50" becomes "123450" and is then padded to
        ' "0000123450".
        sAmount = Tools.Replace(sAmount, ",", "", True)
        sAmount = Tools.Replace(sAmount, ".", "", True)
        sAmount = Tools.Replace(sAmount, "'", "", True)
        sRefNumber = msGetRefNumber(False, False, True)

        sBESR = Tools.Replace(sBESR, ",", "", True)
        sBESR = Tools.Replace(sBESR, ".", "", True)
        msBuildBESRCode = ""
        msBuildBESRCode = msBuildBESRCode & "01"
        msBuildBESRCode = msBuildBESRCode & gsCharToString("0", 10 - Len(sAmount)) & sAmount
        ' The checksum covers only the "01" prefix and the padded amount built so far.
        msBuildBESRCode = msBuildBESRCode & gsGetCheckSum(msBuildBESRCode)
        msBuildBESRCode = msBuildBESRCode & ">"
        msBuildBESRCode = msBuildBESRCode & sRefNumber
        msBuildBESRCode = msBuildBESRCode & "+"
        msBuildBESRCode = msBuildBESRCode & " "
        msBuildBESRCode = msBuildBESRCode & s2Code
        msBuildBESRCode = msBuildBESRCode & gsCharToString("0", 6 - Len(s3Code)) & s3Code
        msBuildBESRCode = msBuildBESRCode & s4Code
        msBuildBESRCode = msBuildBESRCode & ">"


    End Function
End Class
