' Builds a payment reference number for the current order from the digits of its customer and
' order numbers and from per-division account settings, sized to 16 or 27 characters. The settings
' are read first, then non-digit characters are stripped from both numbers, then a format template
' picks characters from these sources position by position. The result may then have its leading
' zeros removed, a checksum appended and spaces inserted every five characters from the right.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main.GeneralProperties
Imports dorrador.Sys.Main.ObjectTools
Partial Public Class DataFunctions


#Region " Reference Number "


    ''' <summary>
    ''' Options are applied in a fixed order: trimming zeros, then the checksum, then block
    ''' grouping. The checksum is therefore computed over the trimmed number and never over the
    ''' spaces.
    ''' </summary>
    Private Function msGetRefNumber(Optional ByVal bMakeBlocks As Boolean = False, _
                                    Optional ByVal bTrimNulls As Boolean = False, _
                                    Optional ByVal bWithCheck As Boolean = True) As String
        Dim i As Integer
        Dim iCustomerLen As Integer
        Dim iOrderLen As Integer

        Dim sRefNumber As String = ""
        Dim sCustomerNumber As String = ""
        Dim sCustomerNr As String
        Dim sOrderNumber As String = ""
        Dim sOrderNr As String
        Dim sAccountNumber As String = gsGetGeneralPropertyDefault(moClientInfo, "PTT_account", "", _
                                                                   moClientInfo.oClientProperties.lDivisionNr)
        Dim sPostalCenterAccount As String = gsGetGeneralPropertyDefault(moClientInfo, "BESR_pc_account", "", _
                                                                         moClientInfo.oClientProperties.lDivisionNr)
        Dim sMemberNumber As String = gsGetGeneralPropertyDefault(moClientInfo, "BESR_member", "", _
                                                                  moClientInfo.oClientProperties.lDivisionNr)
        ' Only 16 and 27 are handled below; any other value leaves the number empty before the
        ' optional checksum.
        Dim iLengthRefNumber As Integer = glCInt(gsGetGeneralPropertyDefault(moClientInfo, "RefNumberSize", "27", _
                                                                             moClientInfo.oClientProperties.lDivisionNr))
        Dim sRefNrFormat As String = gsGetGeneralPropertyDefault(moClientInfo, "RefNrFormat", _
                                                                 "BBBBBBNNNKKKKKKNXXXXXXXXXN", _
                                                                 moClientInfo.oClientProperties.lDivisionNr)

        Dim iCustomerNr As Integer = oDynOrderMember.lProp("InvoiceTo", 0)

        ' A non-zero InvoiceTo is a customer ID used to look up the customer number in
        ' tdCustomers; otherwise the number is taken from the order node itself.
        If iCustomerNr <> 0 Then
            sCustomerNr = DataMethods.gsGetDBValue(moClientInfo, "CustomerNumber", "tdCustomers", _
                                                   "CustomerID=" & iCustomerNr, _
                                                   "", Sys.Data.PublicEnums.wfEnumDataSources.wfFromDatabase)
        Else
            sCustomerNr = msAddNodeProp("CustomerNumber", oDynOrderMember, 0)
        End If
        sOrderNr = msAddNodeProp("OrderNumber", oDynOrderMember, 0)

        ' Each character that IsNumeric accepts is kept, so an order number of "A-1023" becomes
        ' "1023".
        For i = 1 To Len(sOrderNr)
            If IsNumeric(Mid(sOrderNr, i, 1)) Then sOrderNumber = sOrderNumber & Mid(sOrderNr, i, 1)
        Next i

        For i = 1 To Len(sCustomerNr)
            If IsNumeric((Mid(sCustomerNr, i, 1))) Then sCustomerNumber = sCustomerNumber & Mid(sCustomerNr, i, 1)
        Next i
        iCustomerLen = Len(sCustomerNumber)
        iOrderLen = Len(sOrderNumber)

        Select Case iLengthRefNumber
            Case 16
                If sRefNrFormat <> "" Then
                    Dim iCustomerNrPos As Integer
                    Dim iOrderNrPos As Integer
                    Dim iMemberNrPos As Integer

                    iCustomerNrPos = 1
                    iOrderNrPos = 1
                    iMemberNrPos = 1
                    ' Each template letter consumes the next character of its own source through a
                    ' separate cursor. N inserts a literal zero, and any other letter adds
                    ' nothing. Once a source runs out, Mid returns an empty string, so extra
                    ' letters for that source add no characters.
                    For i = 1 To Len(sRefNrFormat)
                        If Mid(sRefNrFormat, i, 1) = "C" Or _
                        Mid(sRefNrFormat, i, 1) = "K" Then
                            sRefNumber = sRefNumber & Mid(sCustomerNumber, iCustomerNrPos, 1)
                            iCustomerNrPos = iCustomerNrPos + 1
                        End If
                        If Mid(sRefNrFormat, i, 1) = "O" Then
                            sRefNumber = sRefNumber & Mid(sOrderNumber, iOrderNrPos, 1)
                            iOrderNrPos = iOrderNrPos + 1
                        End If
                        If Mid(sRefNrFormat, i, 1) = "T" Then
                            sRefNumber = sRefNumber & Mid(sAccountNumber, iMemberNrPos, 1)
                            iMemberNrPos = iMemberNrPos + 1
                        End If
                        If Mid(sRefNrFormat, i, 1) = "N" Then
                            sRefNumber = sRefNumber & "0"
                        End If
                    Next i
                    ' The number is padded on the left toward 15 characters, which leaves room for
                    ' the single check character appended later to make 16.
                    sRefNumber = gsCharToString("0", 15 - Len(sRefNumber)) & sRefNumber
                Else
                    ' Without a template, the customer digits are placed directly before the order
                    ' digits behind the zero padding.
                    sRefNumber = gsCharToString("0", 15 - iCustomerLen - iOrderLen) _
                               & Right(sCustomerNumber, iCustomerLen) _
                               & Right(sOrderNumber, iOrderLen)
                End If

            Case 27
                If sRefNrFormat <> "" Then
                    Dim iCustomerNrPos As Integer
                    Dim iOrderNrPos As Integer
                    Dim iPostalCenterPos As Integer
                    Dim iMemberNrPos As Integer

                    iCustomerNrPos = 1
                    iOrderNrPos = 1
                    iPostalCenterPos = 1
                    iMemberNrPos = 1
                    ' This loop works like the 16-character one, with B also drawing from the
                    ' postal center account.
                    For i = 1 To Len(sRefNrFormat)
                        If Mid(sRefNrFormat, i, 1) = "C" Or _
                        Mid(sRefNrFormat, i, 1) = "K" Then
                            sRefNumber = sRefNumber & Mid(sCustomerNumber, iCustomerNrPos, 1)
                            iCustomerNrPos = iCustomerNrPos + 1
                        End If
                        If Mid(sRefNrFormat, i, 1) = "O" Then
                            sRefNumber = sRefNumber & Mid(sOrderNumber, iOrderNrPos, 1)
                            iOrderNrPos = iOrderNrPos + 1
                        End If
                        If Mid(sRefNrFormat, i, 1) = "B" Then
                            sRefNumber = sRefNumber & Mid(sPostalCenterAccount, iPostalCenterPos, 1)
                            iPostalCenterPos = iPostalCenterPos + 1
                        End If
                        If Mid(sRefNrFormat, i, 1) = "T" Then
                            sRefNumber = sRefNumber & Mid(sAccountNumber, iMemberNrPos, 1)
                            iMemberNrPos = iMemberNrPos + 1
                        End If
                        If Mid(sRefNrFormat, i, 1) = "N" Then
                            sRefNumber = sRefNumber & "0"
                        End If
                    Next i
                    ' The padding here targets 26 characters, so the check character brings the
                    ' total to 27.
                    sRefNumber = gsCharToString("0", 26 - Len(sRefNumber)) & sRefNumber
                Else
                    ' should not happen... This is just for fail safing
                    sRefNumber = gsCharToString("0", 15 - iCustomerLen - iOrderLen) _
                                & Right(sCustomerNumber, iCustomerLen) _
                                & Right(sOrderNumber, iOrderLen)
                    ' The fallback prefixes the postal center account, padded toward 12
                    ' characters, to the 15-character customer and order part.
                    sRefNumber = gsCharToString("0", 12 - Len(sPostalCenterAccount)) & sPostalCenterAccount & sRefNumber
                End If
        End Select

        If bTrimNulls Then
            Dim sNewNumber As String
            i = 1
            sNewNumber = ""
            ' The loop scans for the first character that is not "0" and keeps everything from
            ' there. If the number is empty or all zeros, Mid past the end returns an empty
            ' string, which also ends the loop, and the result is empty.
            Do
                If Mid(sRefNumber, i, 1) <> "0" Then
                    sNewNumber = sNewNumber & Mid(sRefNumber, i)
                    Exit Do
                End If
                i = i + 1
            Loop
            sRefNumber = sNewNumber
        End If

        If bWithCheck Then sRefNumber = sRefNumber & gsGetCheckSum(sRefNumber)

        ' Make blocks of 5 digits from the right
        If bMakeBlocks Then
            ' Spaces are inserted from right to left so that the earlier split positions stay
            ' valid. A 27-character number splits after positions 22, 17, 12, 7 and 2, giving a
            ' 2-character lead block and five blocks of 5. A number of five characters or fewer
            ' gets no spaces.
            For i = Len(sRefNumber) - 5 To 1 Step -5
                sRefNumber = Left(sRefNumber, i) & " " & Mid(sRefNumber, i + 1)
            Next
        End If

        Return sRefNumber

    End Function

#End Region

End Class
