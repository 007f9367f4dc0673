' Saves two grids of tax settings posted as XML, one grid per function. Each function parses the
' XML and opens a transaction on oClientInfo.oDataConn. It then walks a fixed number of rows whose
' node names end in _R plus the row index, and for each row deletes, updates or inserts a table
' row before committing. Any exception logs the message, rolls back the transaction and rethrows.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools.DataTypeFunctions

Public Class TaxKeysTaxCodes

    ''' <summary>
    ''' Stores up to 15 rows mapping tax keys to tax codes for application type lAppID, keyed by
    ''' TaxAppType and TaxRelationID. It returns the commit result. A parse failure returns False
    ''' before any transaction is opened.
    ''' </summary>
    Public Shared Function gbUpdateTaxKeysTaxCodes(ByVal oClientInfo As ClientInfo, ByVal lAppID As Integer, ByVal sXmlValues As String) As Boolean
        Dim i As Integer 'Counter 
        Dim lCount As Integer
        Dim xmlField As Sys.Xml.XmlNode
        Dim xmlRoot As Sys.Xml.XmlNode
        Dim xmlValues As Sys.Xml.XmlDocument
        Dim sSQL As String
        Dim lTaxRelationID As Integer
        Dim lTaxKey As Integer
        Dim sTaxKeyExt As String
        Dim sTaxCode As String
        Dim sTaxCode2 As String = ""
        Dim sStartDate As String

        Try
            ' The row count is fixed, so rows 0 to 14 are always read. A row with no nodes falls
            ' into the delete branch, which does nothing because its TaxRelationID stays 0.
            lCount = 15
            xmlValues = New Sys.Xml.XmlDocument
            If Not xmlValues.loadXML(sXmlValues) Then
                oClientInfo.LogSysEvent("TaxKeysTaxCodesT: error parsing Values: " & xmlValues.parseError.reason)
                Exit Function
            End If
            'XML-file -> read only node with values
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo)

            xmlRoot = xmlValues.documentElement

            'set all data lines 
            For i = 0 To lCount - 1
                'get values
                lTaxRelationID = 0 : lTaxKey = 0 : sTaxKeyExt = "" : sTaxCode = "" : sTaxCode2 = "" : sStartDate = ""
                xmlField = xmlRoot.selectSingleNode("txtTaxRelationID_R" & CStr(i))
                If Not xmlField Is Nothing Then lTaxRelationID = CInt(xmlField.text)
                xmlField = xmlRoot.selectSingleNode("txtTaxKey_R" & CStr(i))
                If Not xmlField Is Nothing Then lTaxKey = CInt(xmlField.text)
                xmlField = xmlRoot.selectSingleNode("txtTaxKey_R" & CStr(i) & "Ext")
                If Not xmlField Is Nothing Then sTaxKeyExt = xmlField.text
                xmlField = xmlRoot.selectSingleNode("txtTaxCode_R" & CStr(i))
                If Not xmlField Is Nothing Then sTaxCode = xmlField.text
                xmlField = xmlRoot.selectSingleNode("txtTaxCode2_R" & CStr(i))
                If Not xmlField Is Nothing Then sTaxCode2 = xmlField.text
                xmlField = xmlRoot.selectSingleNode("txtStartDate_R" & CStr(i))
                If Not xmlField Is Nothing Then sStartDate = xmlField.text

                ' A row without either tax code is treated as empty even if a key was entered.
                ' Example: row 3 has TaxRelationID 42, TaxKey 7 and both codes blank, so its key
                ' becomes 0 and the row matching TaxAppType=lAppID AND TaxRelationID=42 is
                ' deleted.
                If sTaxCode = "" And sTaxCode2 = "" Then
                    lTaxKey = 0
                    sTaxKeyExt = ""
                End If
                If lTaxKey = 0 And sTaxKeyExt = "" Then
                    If lTaxRelationID <> 0 Then glDBDelete(oClientInfo, _
                        "tdTaxKeysTaxCodes", "TaxAppType=" & lAppID & " AND TaxRelationID=" & lTaxRelationID)
                Else
                    ' New rows get their TaxRelationID from RecordID.glGetNextRecordID. sTaxKeyExt
                    ' only decides emptiness above and is never written, so a row with key 0 and a
                    ' non-empty extension is stored with TaxKey 0.
                    If lTaxRelationID = 0 Then
                        lTaxRelationID = RecordID.glGetNextRecordID(oClientInfo, "tdTaxKeysTaxCodes")
                        sSQL = "INSERT INTO tdTaxKeysTaxCodes(TaxAppType,TaxRelationID,TaxKey,TaxCode,TaxCode2,StartDate) " & _
                            " VALUES ( " & lAppID & "," & lTaxRelationID & "," & lTaxKey & "," & gsStr2Sql(sTaxCode) & "," & _
                            gsStr2Sql(sTaxCode2) & "," & gsDate2Sql(sStartDate) & ")"
                        glDBExecute(oClientInfo, sSQL)
                    Else
                        sSQL = "TaxKey=" & lTaxKey & ", TaxCode=" & gsStr2Sql(sTaxCode) & ", TaxCode2=" & _
                            gsStr2Sql(sTaxCode2) & ", StartDate=" & gsDate2Sql(sStartDate)
                        glDBUpdate(oClientInfo, "tdTaxKeysTaxCodes", sSQL, _
                            "TaxRelationID=" & lTaxRelationID & " AND TaxAppType=" & lAppID)
                    End If
                End If

            Next i
            ' The function returns whatever the commit reports, because the loop keeps no per-row
            ' result.
            gbUpdateTaxKeysTaxCodes = oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in gbUpdateTaxKeysTaxCodes: " & ex.Message)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Stores up to 10 tax account rows for one side chosen by bSales, keyed by SalesTax and
    ''' TaxKey. SalesTax is written as CInt(bSales), which VB evaluates to -1 for True and 0 for
    ''' False. A parse failure returns False before any transaction is opened.
    ''' </summary>
    Public Shared Function gbUpdateTaxAccounts(ByVal oClientInfo As ClientInfo, ByVal bSales As Boolean, _
        ByVal sXmlValues As String) As Boolean
        Dim i As Integer 'Counter 
        Dim lCount As Integer
        Dim xmlField As Sys.Xml.XmlNode
        Dim xmlRoot As Sys.Xml.XmlNode
        Dim xmlValues As Sys.Xml.XmlDocument
        Dim sSQL As String
        Dim lTaxKey As Integer
        Dim sTaxKeyExt As String
        Dim lImpersonalAccount As Integer
        Dim lClearingAccount As Integer
        Dim lTaxAccount As Integer
        Dim lCashdiscountAccount As Integer
        Dim sAccountTemplate As String
        Dim sTaxKeyOrig As String

        Try
            lCount = 10
            xmlValues = New Sys.Xml.XmlDocument
            If Not xmlValues.loadXML(sXmlValues) Then
                oClientInfo.LogSysEvent("TaxAccountsT: error parsing Values: " & xmlValues.parseError.reason)
                Exit Function
            End If
            'XML-file -> read only node with values
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo)

            xmlRoot = xmlValues.documentElement

            'set all data lines 
            For i = 0 To lCount - 1
                'get values
                sTaxKeyOrig = "" : lTaxKey = 0 : lImpersonalAccount = 0 : lClearingAccount = 0 : lTaxAccount = 0
                lCashdiscountAccount = 0 : sAccountTemplate = "" : sTaxKeyExt = ""
                xmlField = xmlRoot.selectSingleNode("txtTaxKey_R" & CStr(i))
                If Not xmlField Is Nothing Then lTaxKey = CInt(xmlField.text)
                xmlField = xmlRoot.selectSingleNode("txtTaxKey_R" & CStr(i) & "Ext")
                If Not xmlField Is Nothing Then sTaxKeyExt = xmlField.text
                xmlField = xmlRoot.selectSingleNode("txtTaxKeyOrig_R" & CStr(i))
                If Not xmlField Is Nothing Then sTaxKeyOrig = xmlField.text
                xmlField = xmlRoot.selectSingleNode("txtImpersonalAccount_R" & CStr(i))
                If Not xmlField Is Nothing Then lImpersonalAccount = CInt(xmlField.text)
                xmlField = xmlRoot.selectSingleNode("txtClearingAccount_R" & CStr(i))
                If Not xmlField Is Nothing Then lClearingAccount = CInt(xmlField.text)
                xmlField = xmlRoot.selectSingleNode("txtTaxAccount_R" & CStr(i))
                If Not xmlField Is Nothing Then lTaxAccount = CInt(xmlField.text)
                xmlField = xmlRoot.selectSingleNode("txtCashDiscountAccount_R" & CStr(i))
                If Not xmlField Is Nothing Then lCashdiscountAccount = CInt(xmlField.text)
                xmlField = xmlRoot.selectSingleNode("txtAccountTemplate_R" & CStr(i))
                If Not xmlField Is Nothing Then sAccountTemplate = xmlField.text

                ' When an original key was posted, the row under that key is removed if the
                ' extension is blank or the key changed. Example: original "5" read by glCInt as
                ' 5, new key 7 and extension "x" delete TaxKey 5, then TaxKey 7 is updated or
                ' inserted below. With a blank extension and key 5 unchanged, the TaxKey 5 row is
                ' deleted and then inserted again with the posted accounts.
                If (sTaxKeyExt = "" Or lTaxKey <> glCInt(sTaxKeyOrig)) And sTaxKeyOrig <> "" Then
                    glDBDelete(oClientInfo, "tdTaxAccounts", "SalesTax=" & CInt(bSales) & _
                        " AND TaxKey=" & CStr(glCInt(sTaxKeyOrig)))
                End If
                ' A key of 0 is saved only when its extension is exactly "0". The existence check
                ' runs after the delete above, so it already sees that row as gone.
                If lTaxKey <> 0 Or sTaxKeyExt = "0" Then
                    If gbDBExists(oClientInfo, "TaxKey", "tdTaxAccounts", "SalesTax=" & _
                        CInt(bSales) & " AND TaxKey=" & CStr(lTaxKey), wfEnumDataSources.wfSourceSystem) Then

                        ' Every account column is overwritten, so any account left blank in the
                        ' grid is stored as 0.
                        glDBUpdate(oClientInfo, "tdTaxAccounts", "ImpersonalAccount=" & lImpersonalAccount & _
                            ",ClearingAccount=" & lClearingAccount & ",TaxAccount=" & lTaxAccount & _
                            ",CashDiscountAccount=" & lCashdiscountAccount & _
                            ",AccountTemplate=" & gsStr2Sql(sAccountTemplate), _
                            "SalesTax=" & CInt(bSales) & " AND TaxKey=" & CStr(lTaxKey))
                    Else
                        sSQL = "INSERT INTO tdTaxAccounts(TaxKey,SalesTax,ImpersonalAccount,ClearingAccount," & _
                            "TaxAccount,CashDiscountAccount,AccountTemplate) " & _
                            " VALUES(" & lTaxKey & "," & CInt(bSales) & "," & lImpersonalAccount & "," & lClearingAccount & _
                            "," & lTaxAccount & "," & lCashdiscountAccount & "," & gsStr2Sql(sAccountTemplate) & ")"
                        glDBExecute(oClientInfo, sSQL)
                    End If
                End If

            Next i
            ' The function returns the commit result, and a failed commit is reported only through
            ' this Boolean.
            gbUpdateTaxAccounts = oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in gbUpdateTaxAccounts: " & ex.Message)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Throw ex
        End Try

    End Function


End Class
