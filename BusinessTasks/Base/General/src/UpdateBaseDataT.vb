' Saves settings that arrive as an XML document of form values into the database, with each shared
' function doing its work inside one transaction on oClientInfo.oDataConn. The two order-text
' functions replace all default header and footer text IDs for sales or for purchase orders by
' deleting the rows and inserting them again. The two bank-data functions walk ten numbered row
' slots for one customer or supplier. For each slot they update, delete or insert a row in
' tdBankData or tdBankDataS and record the change through the change-log methods. A parse failure
' returns False before any transaction is begun; after a database error the order-text functions
' roll back and rethrow, while the bank-data functions roll back and return False.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.SearchDefinitions
Imports dorrador.Sys.DataViews.GridsAndLists2
Imports dorrador.BusinessTasks.Base.Updates.General.ChangeLogMethods

Public Class UpdateBaseDataT

    ''' <summary>
    ''' Sales variant: rebuilds the rows of tdOrderTextDefaults with IsSales=-1 from the form
    ''' values, writing one row per order type that has a nonzero header or footer selection, and
    ''' returns the result of the commit.
    ''' </summary>
    Public Shared Function gbUpdateOrderTexts(ByVal oClientInfo As ClientInfo, _
                                            ByVal sXmlValues As String) As Boolean

        Dim ozXmlNode As XmlNode
        Dim ozModuleNode As XmlNode
        Dim ozXmlDoc As XmlDocument
        Dim lOrdertype As Integer
        Dim sHeadertext As String
        Dim sFootertext As String
        sHeadertext = ""
        sFootertext = ""
        Dim sSql As String

        Try
            ozXmlDoc = New XmlDocument
            ' A parse failure logs the reason and leaves through Exit Function before the
            ' transaction is begun, so the function returns its default False and the table is not
            ' touched.
            If Not ozXmlDoc.loadXML(sXmlValues) Then
                oClientInfo.LogSysEvent("UpdateOrdertTextsT: error parsing Values: " & _
                                        ozXmlDoc.parseError.reason)
                Exit Function
            End If

            ' The delete and every insert share this transaction, so the sales defaults are either
            ' replaced as a whole or, on an exception, left as they were.
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
            'delete all last entries and insert them again
            glDBDelete(oClientInfo, "tdOrderTextDefaults", "IsSales=-1")

            ' Child names carry the order type after an eight-character prefix, such as cboHead_3
            ' or cboFoot_3; children that match neither prefix are ignored.
            For Each ozXmlNode In ozXmlDoc.documentElement.childNodes
                ' lOrdertype stays 0 unless one of the branches below picks this node, and 0 means
                ' nothing is inserted for it.
                lOrdertype = 0
                ' Val turns empty or non-numeric text into 0, so such a node is skipped. A header
                ' with a value wins and also takes the footer of the same order type.
                If Left(ozXmlNode.nodeName, 8) = "cboHead_" And Val(ozXmlNode.text) <> 0 Then
                    ' Mid from position 9 takes the suffix after the prefix; a suffix that cannot
                    ' become an Integer throws, which rolls back everything done so far.
                    lOrdertype = Mid(ozXmlNode.nodeName, 9)
                    sHeadertext = Val(ozXmlNode.text)
                    ozModuleNode = ozXmlDoc.documentElement.selectSingleNode("cboFoot_" & lOrdertype)

                    If Not ozModuleNode Is Nothing Then
                        ' The footer is used as found, so a footer of 0 beside a set header is
                        ' written as 0, not as Null.
                        sFootertext = Val(ozModuleNode.text)
                    Else
                        ' "Null" goes into the SQL text unquoted, so the column receives SQL NULL.
                        sFootertext = "Null"
                    End If
                ElseIf Left(ozXmlNode.nodeName, 8) = "cboFoot_" And Val(ozXmlNode.text) <> 0 Then
                    ozModuleNode = ozXmlDoc.documentElement.selectSingleNode("cboHead_" & Mid(ozXmlNode.nodeName, 9))
                    If ozModuleNode Is Nothing OrElse Val(ozModuleNode.text) = 0 Then
                        lOrdertype = Mid(ozXmlNode.nodeName, 9)
                        sFootertext = Val(ozXmlNode.text)
                        sHeadertext = "Null"

                    End If
                End If
                ' Header and footer hold numbers from Val or the literal Null, so they go into the
                ' statement without quotes; every row gets IsSales -1 and DivisionNr 0.
                If lOrdertype <> 0 Then
                    sSql = "INSERT INTO tdOrderTextDefaults(OrderType,IsSales,DivisionNr,HeaderText,FooterText) VALUES (" & _
                            lOrdertype & "," & _
                            "-1" & "," & _
                            "0" & "," & _
                            sHeadertext & "," & _
                            sFootertext & ")"
                    glDBExecute(oClientInfo, sSql)
                End If
            Next
            ' Only reached after every insert succeeded; the function returns whatever
            ' gbCommitTrans reports.
            gbUpdateOrderTexts = oClientInfo.oDataConn.gbCommitTrans(oClientInfo)

        Catch ex As System.Exception
            ' Logs the error, rolls back the delete and any inserts made so far, then rethrows, so
            ' callers see the exception rather than a False result.
            oClientInfo.LogSysEvent("Error in gbUpdateOrderTexts: " & ex.Message)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Throw ex
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Purchase variant of gbUpdateOrderTexts. It uses the same parsing and the same
    ''' one-row-per-order-type rules, but replaces the rows with IsSales=0 and inserts new rows with
    ''' IsSales 0.
    ''' </summary>
    Public Shared Function gbUpdatePurchaseOrderTexts(ByVal oClientInfo As ClientInfo, _
                                            ByVal sXmlValues As String) As Boolean

        Dim ozXmlNode As XmlNode
        Dim ozModuleNode As XmlNode
        Dim ozXmlDoc As XmlDocument
        Dim lOrdertype As Integer
        Dim sHeadertext As String
        Dim sFootertext As String
        sHeadertext = ""
        sFootertext = ""
        Dim sSql As String

        Try
            ozXmlDoc = New XmlDocument
            If Not ozXmlDoc.loadXML(sXmlValues) Then
                oClientInfo.LogSysEvent("UpdateOrdertTextsT: error parsing Values: " & _
                                        ozXmlDoc.parseError.reason)
                Exit Function
            End If

            ' The delete of the purchase rows and all inserts below share this transaction.
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
            'delete all last entries and insert them again
            glDBDelete(oClientInfo, "tdOrderTextDefaults", "IsSales=0")

            For Each ozXmlNode In ozXmlDoc.documentElement.childNodes
                lOrdertype = 0
                ' The selection works as for sales: a nonzero header wins and takes the footer of
                ' the same order type, and a nonzero footer only stands alone when its header is
                ' absent or 0.
                If Left(ozXmlNode.nodeName, 8) = "cboHead_" And Val(ozXmlNode.text) <> 0 Then
                    lOrdertype = Mid(ozXmlNode.nodeName, 9)
                    sHeadertext = Val(ozXmlNode.text)
                    ozModuleNode = ozXmlDoc.documentElement.selectSingleNode("cboFoot_" & lOrdertype)

                    If Not ozModuleNode Is Nothing Then
                        sFootertext = Val(ozModuleNode.text)
                    Else
                        sFootertext = "Null"
                    End If
                ElseIf Left(ozXmlNode.nodeName, 8) = "cboFoot_" And Val(ozXmlNode.text) <> 0 Then
                    ozModuleNode = ozXmlDoc.documentElement.selectSingleNode("cboHead_" & Mid(ozXmlNode.nodeName, 9))
                    If ozModuleNode Is Nothing OrElse Val(ozModuleNode.text) = 0 Then
                        lOrdertype = Mid(ozXmlNode.nodeName, 9)
                        sFootertext = Val(ozXmlNode.text)
                        sHeadertext = "Null"

                    End If
                End If
                If lOrdertype <> 0 Then
                    ' IsSales 0 marks a purchase row; header and footer are unquoted numbers or
                    ' Null.
                    sSql = "INSERT INTO tdOrderTextDefaults(OrderType,IsSales,DivisionNr,HeaderText,FooterText) VALUES (" & _
                            lOrdertype & "," & _
                            "0" & "," & _
                            "0" & "," & _
                            sHeadertext & "," & _
                            sFootertext & ")"
                    glDBExecute(oClientInfo, sSql)
                End If
            Next
            gbUpdatePurchaseOrderTexts = oClientInfo.oDataConn.gbCommitTrans(oClientInfo)

        Catch ex As System.Exception
            ' Rolls back and rethrows, as the sales variant does.
            oClientInfo.LogSysEvent("Error in gbUpdatePurchaseOrderTexts: " & ex.Message)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Throw ex
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Saves up to ten bank rows posted for one customer, matched by the slot suffixes _R0 to _R9.
    ''' For each slot, an ID with a bank name updates the row and an ID without a bank name deletes
    ''' it. A bank name without an ID inserts a new row, and a slot with neither does nothing.
    ''' </summary>
    Public Shared Function gbUpdateCustomerBankData(ByVal oClientInfo As ClientInfo, _
                                      ByVal lCustomer As Integer, _
                                      ByVal sXmlValues As String) As Boolean

        ' A customer of 0 returns False before anything is parsed or begun.
        If lCustomer = 0 Then Exit Function

        Dim i As Integer
        Dim lBankDataID As Integer

        Dim oXmlNode As XmlNode
        Dim oXmlDoc As New XmlDocument
        ' A parse failure returns False before the transaction is begun, so there is nothing to
        ' roll back.
        If Not oXmlDoc.loadXML(sXmlValues) Then
            oClientInfo.LogSysEvent("UpdateBaseDataT.CustomerBankData: error parsing Values: " & _
                                    oXmlDoc.parseError.reason)
            Exit Function
        End If


        Dim bNewBankData As Boolean
        Dim bBankCollection As Boolean
        Dim bDefaultBank As Boolean
        Dim bDebitAdviceAllowed As Boolean
        Dim rsBankData As Recordset
        Dim rsOldData As Recordset
        Dim sUpdateSql As String
        Dim sInsertSql As String
        Dim sChangeLogFields As String
        Dim sBank As String
        Dim sBankNumber As String
        Dim sBankAccountNumber As String
        Dim sBankAccountOwner As String
        Dim sBankCountry As String
        Dim sBankIBAN As String
        Dim sBankBIC As String


        ' These columns are read before and after each write and handed to the change-log methods,
        ' so both recordsets always carry the same fields.
        sChangeLogFields = "Bank,BankNumber,BankAccountNumber,BankAccountOwner," & _
                            "BankCountry,BankCollection,DefaultBank,BankIBAN,BankBIC,DebitAdviceAllowed"

        oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
        oXmlNode = oXmlDoc.documentElement

        ' A field read that raises an error is skipped and the next one runs. A missing node
        ' makes .text fail, so that field keeps the default set at the top of the loop. Database
        ' errors go to BankDataError, which rolls back and returns False.
        On Error Resume Next

        ' There are ten fixed slots; a slot whose nodes are absent reads as empty and is skipped.
        For i = 0 To 9
            ' Resetting the values on each pass means a value from the previous slot does not
            ' carry over into a slot whose node is missing.
            lBankDataID = 0
            sBank = ""
            sBankNumber = ""
            sBankAccountNumber = ""
            sBankAccountOwner = ""
            sBankCountry = ""
            sBankIBAN = ""
            sBankBIC = ""
            bBankCollection = False
            bDefaultBank = False
            bDebitAdviceAllowed = False

            On Error Resume Next
            ' CInt of empty or non-numeric text fails under Resume Next, which leaves lBankDataID
            ' at 0 and makes the slot count as new.
            lBankDataID = CInt(oXmlNode.selectSingleNode("txtBankDataID_R" & CStr(i)).text)
            sBank = oXmlNode.selectSingleNode("txtBank_R" & CStr(i)).text
            sBankNumber = oXmlNode.selectSingleNode("txtBankNumber_R" & CStr(i)).text
            sBankAccountNumber = oXmlNode.selectSingleNode("txtBankAccountNumber_R" & CStr(i)).text
            sBankAccountOwner = oXmlNode.selectSingleNode("txtBankAccountOwner_R" & CStr(i)).text
            sBankCountry = oXmlNode.selectSingleNode("cboBankCountry_R" & CStr(i)).text
            ' CBool accepts text such as "True", "False", "-1" or "0"; any other text fails and
            ' the flag keeps False.
            bBankCollection = CBool(oXmlNode.selectSingleNode("chkBankCollection_R" & CStr(i)).text)
            bDefaultBank = CBool(oXmlNode.selectSingleNode("chkDefaultBank_R" & CStr(i)).text)
            sBankIBAN = oXmlNode.selectSingleNode("txtBankIBAN_R" & CStr(i)).text
            sBankBIC = oXmlNode.selectSingleNode("txtBankBIC_R" & CStr(i)).text
            bDebitAdviceAllowed = CBool(oXmlNode.selectSingleNode("chkDebitAdviceAllowed_R" & CStr(i)).text)
            On Error GoTo BankDataError

            ' The bank name alone decides whether the slot holds data; the other fields may be
            ' empty.
            bNewBankData = Not (sBank = "")

            ' From this point every error jumps to BankDataError, so a failed statement ends the
            ' whole loop.
            If lBankDataID <> 0 Then
                'update tdBankData table
                If bNewBankData Then

                    ' The old values are read before the update so the change log can compare
                    ' before with after; the CustomerID condition limits each statement to this
                    ' customer's row.
                    rsOldData = grsGetDBRecordset(oClientInfo, sChangeLogFields, "tdBankData", "BankDataID=" & lBankDataID & " AND CustomerID=" & lCustomer, "", "", dbPhysical)

                    ' Text values pass through gsStr2Sql, while each flag is written as its
                    ' negation, which gives 1 for True and 0 for False.
                    sUpdateSql = "Bank=" & gsStr2Sql(sBank) & "," & _
                                    "BankNumber=" & gsStr2Sql(sBankNumber) & "," & _
                                    "BankAccountNumber=" & gsStr2Sql(sBankAccountNumber) & "," & _
                                    "BankAccountOwner=" & gsStr2Sql(sBankAccountOwner) & "," & _
                                    "BankCountry=" & gsStr2Sql(sBankCountry) & "," & _
                                    "BankIBAN=" & gsStr2Sql(sBankIBAN) & "," & _
                                    "BankBIC=" & gsStr2Sql(sBankBIC) & "," & _
                                    "BankCollection=" & -bBankCollection & "," & _
                                    "DefaultBank=" & -bDefaultBank & "," & _
                                    "DebitAdviceAllowed=" & -bDebitAdviceAllowed


                    glDBUpdate(oClientInfo, "tdBankData", sUpdateSql, "BankDataID=" & lBankDataID & " AND CustomerID=" & lCustomer)

                    ' The row is read again after the update so the change log receives the values
                    ' as stored.
                    rsBankData = grsGetDBRecordset(oClientInfo, sChangeLogFields, "tdBankData", "BankDataID=" & lBankDataID & " AND CustomerID=" & lCustomer, "", "", dbPhysical)
                    gbWriteChangeLogChange(oClientInfo, "Customers", CStr(lCustomer), "BankData", rsOldData, rsBankData)

                Else
                    ' A cleared bank name on an existing ID deletes the row; the change-log delete
                    ' is written first, while the row still exists.
                    gbWriteChangeLogDelete(oClientInfo, "Customers", CStr(lCustomer), "BankData")
                    glDBDelete(oClientInfo, "tdBankData", "BankDataID=" & lBankDataID & " AND CustomerID=" & lCustomer)

                End If
            Else
                If bNewBankData Then

                    ' The new row takes its ID from glGetNextRecordID inside the same transaction.
                    lBankDataID = glGetNextRecordID(oClientInfo, "tdBankData")

                    sInsertSql = "INSERT INTO tdBankData(BankDataID,CustomerID,Bank,BankNumber,BankAccountNumber," & _
                                "BankAccountOwner,BankCountry,BankIBAN,BankBIC,BankCollection," & _
                                "DefaultBank,DebitAdviceAllowed) VALUES (" & _
                                lBankDataID & "," & _
                                lCustomer & "," & _
                                gsStr2Sql(sBank) & "," & _
                                gsStr2Sql(sBankNumber) & "," & _
                                gsStr2Sql(sBankAccountNumber) & "," & _
                                gsStr2Sql(sBankAccountOwner) & "," & _
                                gsStr2Sql(sBankCountry) & "," & _
                                gsStr2Sql(sBankIBAN) & "," & _
                                gsStr2Sql(sBankBIC) & "," & _
                                -bBankCollection & "," & _
                                -bDefaultBank & "," & _
                                -bDebitAdviceAllowed & ")"

                    glDBExecute(oClientInfo, sInsertSql)

                    ' The new row is read back by its new ID so it can feed the change log's new
                    ' entry.
                    rsBankData = grsGetDBRecordset(oClientInfo, sChangeLogFields, "tdBankData", "BankDataID=" & lBankDataID, "", "", dbPhysical)
                    gbWriteChangeLogNew(oClientInfo, "Customers", CStr(lCustomer), "BankData", rsBankData)

                End If
            End If

        Next
        ' Turning error handling off here means a failure in the commit itself does not reach
        ' BankDataError and goes to the caller instead.
        On Error GoTo 0
        gbUpdateCustomerBankData = oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
        Exit Function
' Any database error in the loop lands here. The whole transaction is rolled back, including slots
' already written, and False is returned.
BankDataError:
        oClientInfo.LogSysEvent("Error in gbUpdateCustomerBankData: " & Err.Description)
        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
        gbUpdateCustomerBankData = False
    End Function

    ''' <summary>
    ''' Supplier counterpart of gbUpdateCustomerBankData, with the same ten slots and the same
    ''' update, delete and insert rules. It works against tdBankDataS keyed by SupplierID, logs
    ''' under "Suppliers", and has no DebitAdviceAllowed field.
    ''' </summary>
    Public Shared Function gbUpdateSupplierBankData(ByVal oClientInfo As ClientInfo, _
                                      ByVal lSupplier As Integer, _
                                      ByVal sXmlValues As String) As Boolean

        ' A supplier of 0 returns False before anything is parsed or begun.
        If lSupplier = 0 Then Exit Function

        Dim i As Integer
        Dim lBankDataID As Integer

        Dim oXmlNode As XmlNode
        Dim oXmlDoc As New XmlDocument
        ' A parse failure returns False before the transaction is begun.
        If Not oXmlDoc.loadXML(sXmlValues) Then
            oClientInfo.LogSysEvent("UpdateBaseDataT.SupplierBankData: error parsing Values: " & _
                                    oXmlDoc.parseError.reason)
            Exit Function
        End If

        Dim bNewBankData As Boolean
        Dim bBankCollection As Boolean
        Dim bDefaultBank As Boolean
        Dim rsBankData As Recordset
        Dim rsOldData As Recordset
        Dim sUpdateSql As String
        Dim sInsertSql As String
        Dim sChangeLogFields As String
        Dim sBank As String
        Dim sBankNumber As String
        Dim sBankAccountNumber As String
        Dim sBankAccountOwner As String
        Dim sBankCountry As String
        Dim sBankIBAN As String
        Dim sBankBIC As String

        ' This is the customer field list without DebitAdviceAllowed, read before and after each
        ' write for the change log.
        sChangeLogFields = "Bank,BankNumber,BankAccountNumber,BankAccountOwner," & _
                            "BankCountry,BankCollection,DefaultBank,BankIBAN,BankBIC"

        oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
        oXmlNode = oXmlDoc.documentElement

        ' As for customers, failed reads are skipped and keep the default reset at the top of
        ' the loop. Database errors go to BankDataError, which rolls back and returns False.
        On Error Resume Next

        For i = 0 To 9
            ' Resetting the values on each pass means a missing node leaves the default value
            ' rather than the previous slot's value.
            lBankDataID = 0
            sBank = ""
            sBankNumber = ""
            sBankAccountNumber = ""
            sBankAccountOwner = ""
            sBankCountry = ""
            sBankIBAN = ""
            sBankBIC = ""
            bBankCollection = False
            bDefaultBank = False

            On Error Resume Next
            ' An empty or non-numeric ID fails under Resume Next and stays 0, so the slot is
            ' treated as new.
            lBankDataID = CInt(oXmlNode.selectSingleNode("txtBankDataID_R" & CStr(i)).text)
            sBank = oXmlNode.selectSingleNode("txtBank_R" & CStr(i)).text
            sBankNumber = oXmlNode.selectSingleNode("txtBankNumber_R" & CStr(i)).text
            sBankAccountNumber = oXmlNode.selectSingleNode("txtBankAccountNumber_R" & CStr(i)).text
            sBankAccountOwner = oXmlNode.selectSingleNode("txtBankAccountOwner_R" & CStr(i)).text
            sBankCountry = oXmlNode.selectSingleNode("cboBankCountry_R" & CStr(i)).text
            bBankCollection = CBool(oXmlNode.selectSingleNode("chkBankCollection_R" & CStr(i)).text)
            bDefaultBank = CBool(oXmlNode.selectSingleNode("chkDefaultBank_R" & CStr(i)).text)
            sBankIBAN = oXmlNode.selectSingleNode("txtBankIBAN_R" & CStr(i)).text
            sBankBIC = oXmlNode.selectSingleNode("txtBankBIC_R" & CStr(i)).text

            ' From here on, errors jump to BankDataError and roll back every slot.
            On Error GoTo BankDataError
            bNewBankData = Not (sBank = "")

            If lBankDataID <> 0 Then
                'update tdBankDataS table
                If bNewBankData Then

                    ' The old values are read before the update for the change-log comparison; the
                    ' SupplierID condition limits the statements to this supplier's row.
                    rsOldData = grsGetDBRecordset(oClientInfo, sChangeLogFields, "tdBankDataS", "BankDataID=" & lBankDataID & " AND SupplierID=" & lSupplier, "", "", dbPhysical)

                    ' Flags are written as their negation, 1 for True and 0 for False, as for
                    ' customers.
                    sUpdateSql = "Bank=" & gsStr2Sql(sBank) & "," & _
                                    "BankNumber=" & gsStr2Sql(sBankNumber) & "," & _
                                    "BankAccountNumber=" & gsStr2Sql(sBankAccountNumber) & "," & _
                                    "BankAccountOwner=" & gsStr2Sql(sBankAccountOwner) & "," & _
                                    "BankCountry=" & gsStr2Sql(sBankCountry) & "," & _
                                    "BankIBAN=" & gsStr2Sql(sBankIBAN) & "," & _
                                    "BankBIC=" & gsStr2Sql(sBankBIC) & "," & _
                                    "BankCollection=" & -bBankCollection & "," & _
                                    "DefaultBank=" & -bDefaultBank

                    glDBUpdate(oClientInfo, "tdBankDataS", sUpdateSql, "BankDataID=" & lBankDataID & " AND SupplierID=" & lSupplier)

                    rsBankData = grsGetDBRecordset(oClientInfo, sChangeLogFields, "tdBankDataS", "BankDataID=" & lBankDataID & " AND SupplierID=" & lSupplier, "", "", dbPhysical)
                    gbWriteChangeLogChange(oClientInfo, "Suppliers", CStr(lSupplier), "BankData", rsOldData, rsBankData)

                Else
                    ' The change-log delete is written before the row is removed.
                    gbWriteChangeLogDelete(oClientInfo, "Suppliers", CStr(lSupplier), "BankData")
                    glDBDelete(oClientInfo, "tdBankDataS", "BankDataID=" & lBankDataID & " AND SupplierID=" & lSupplier)

                End If
            Else
                If bNewBankData Then

                    ' The new row takes its ID from glGetNextRecordID inside the same transaction.
                    lBankDataID = glGetNextRecordID(oClientInfo, "tdBankDataS")

                    sInsertSql = "INSERT INTO tdBankDataS(BankDataID,SupplierID,Bank,BankNumber,BankAccountNumber," & _
                                "BankAccountOwner,BankCountry,BankIBAN,BankBIC,BankCollection," & _
                                "DefaultBank) VALUES (" & _
                                lBankDataID & "," & _
                                lSupplier & "," & _
                                gsStr2Sql(sBank) & "," & _
                                gsStr2Sql(sBankNumber) & "," & _
                                gsStr2Sql(sBankAccountNumber) & "," & _
                                gsStr2Sql(sBankAccountOwner) & "," & _
                                gsStr2Sql(sBankCountry) & "," & _
                                gsStr2Sql(sBankIBAN) & "," & _
                                gsStr2Sql(sBankBIC) & "," & _
                                -bBankCollection & "," & _
                                -bDefaultBank & ")"

                    glDBExecute(oClientInfo, sInsertSql)

                    ' The inserted row is read back by its new ID for the change log's new entry.
                    rsBankData = grsGetDBRecordset(oClientInfo, sChangeLogFields, "tdBankDataS", "BankDataID=" & lBankDataID, "", "", dbPhysical)
                    gbWriteChangeLogNew(oClientInfo, "Suppliers", CStr(lSupplier), "BankData", rsBankData)

                End If
            End If

        Next
        ' With error handling off, a failure during the commit goes to the caller and not to
        ' BankDataError.
        On Error GoTo 0
        gbUpdateSupplierBankData = oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
        Exit Function
' Rolls back every slot written in this call and returns False.
BankDataError:
        oClientInfo.LogSysEvent("Error in gbUpdateSupplierBankData: " & Err.Description)
        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
        gbUpdateSupplierBankData = False
    End Function

End Class
