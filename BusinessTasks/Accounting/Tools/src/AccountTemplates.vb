' Copies a chart-of-accounts template from the system tables into the client's accounting tables.
' gbImportAccountTemplate is the entry point. It first creates or updates the impersonal accounts.
' It then runs the booking, default and tax account imports, which look those accounts up by
' AccountNumber and so must come afterwards. Each import matches template rows to existing rows on
' its own key, updates a match only when bOverwriteExisting is True, and inserts rows that have no
' match. The template ID is kept in the general property FMSAccountTemplate.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.DataTools

Public Class AccountTemplates

    ''' <summary>
    ''' Reads AccountID from tdImpersonalAccounts with user and client filtering switched off, and
    ''' passes each one to gbDeleteEntity under the entity name ImpersonalAccounts. Returns True
    ''' whatever gbDeleteEntity reports, and also when the table has no rows.
    ''' </summary>
    Public Shared Function gbDeleteUnusedAccounts(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo) As Boolean
        Dim frs As New FastRecordset

        frs = gfrsGetFastRecordset(oClientInfo, _
            "AccountID", "tdImpersonalAccounts", _
            , , , wfIgnoreUserClient)

        While Not frs.EOF()
            gbDeleteEntity(oClientInfo, "ImpersonalAccounts", frs(0).lValue, "")
            frs.MoveNext()
        End While

        Return True
    End Function
    ''' <summary>
    ''' Template rows come from tsAccountTemplateAccounts in the system data source, and target
    ''' accounts are matched on AccountNumber. Returns False with a translated error only when the
    ''' template has no account rows; otherwise it returns True.
    ''' </summary>
    Public Shared Function gbImportAccountTemplate(ByVal oClientInfo As ClientInfo, ByVal lTemplateID As Integer, ByVal bOverwriteExisting As Boolean) As Boolean
        Dim rs As Recordset = grsGetDBRecordset(oClientInfo, "*", "tsAccountTemplateAccounts", "TemplateID=" & lTemplateID, , , wfDataSourceSystem)
        Dim sSql As String
        Dim lAccountID As Integer

        ' An empty template stops here before anything is written, so the dependent imports and
        ' the FMSAccountTemplate property are left untouched.
        If rs.EOF Then
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Keine Konten für diesen Kontenrahmen gefunden."))
            Return False
        End If

        'create all accounts
        While Not rs.EOF()
            ' A nonzero AccountID means an account with this number already exists; zero selects
            ' the insert branch.
            lAccountID = glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts", "AccountNumber=" & gsStr2Sql(rs("AccountNumber").sValue), , wfIgnoreUserClient)
            If lAccountID Then
                ' Example: template account 1200, found as AccountID 57, gets the template's
                ' description, DATEV fields, type, tax code and VAT declaration position when
                ' overwriting, and is left as it is otherwise. Its AccountNumber and AccountID are
                ' not changed.
                If bOverwriteExisting Then
                    sSql = " AccountDesc=" & gsStr2Sql(rs("AccountDesc").sValue) & _
                           ",  DatevAccount=" & gsStr2Sql(rs("DatevAccount").sValue) & _
                           ",  DatevAutomatic=" & rs("DatevAutomatic").lValue & _
                           ",  AccountType=" & rs("AccountType").lValue & _
                           ",  TaxCode=" & rs("TaxCode").lValue & _
                           ",  VATDeclarationPos=" & gsStr2Sql(rs("VATDeclarationPos").sValue)
                    glDBUpdate(oClientInfo, "tdImpersonalAccounts", sSql, "AccountID=" & lAccountID)
                End If
            Else
                ' glGetNextRecordID supplies the ID, so the insert writes AccountID explicitly.
                lAccountID = glGetNextRecordID(oClientInfo, "tdImpersonalAccounts")

                sSql = "INSERT INTO tdImpersonalAccounts(" & _
                  "AccountID, AccountNumber, AccountDesc, " & _
                  "DatevAccount,  DatevAutomatic, " & _
                  "AccountType, TaxCode, VATDeclarationPos" & ") " & _
                  " VALUES(" & _
                  lAccountID & "," & gsStr2Sql(rs("AccountNumber").sValue) & ", " & gsStr2Sql(rs("AccountDesc").sValue) & ", " & _
                  gsStr2Sql(rs("DatevAccount").sValue) & ", " & rs("DatevAutomatic").lValue & ", " & rs("AccountType").lValue & ", " & rs("TaxCode").lValue & ", " & gsStr2Sql(rs("VATDeclarationPos").sValue) & _
                  ") "
                glDBExecute(oClientInfo, sSql)
            End If


            rs.MoveNext()
        End While

        ' These three resolve account numbers through tdImpersonalAccounts, so they depend on the
        ' loop above having created the accounts. Their Boolean results do not affect this
        ' function's return value.
        gbImportBookingAccounts(oClientInfo, lTemplateID, bOverwriteExisting)
        gbImportDefaultAccounts(oClientInfo, lTemplateID, bOverwriteExisting)
        gbImportTaxAccounts(oClientInfo, lTemplateID, bOverwriteExisting)
        ' Stored whether or not existing rows were overwritten.
        Call gbSetGeneralProperty(oClientInfo, "FMSAccountTemplate", lTemplateID)

        Return True
    End Function
    ''' <summary>
    ''' Returns the template ID that gbImportAccountTemplate recorded in the general properties.
    ''' </summary>
    Public Shared Function glGetCurrentAccountTemplate(ByVal oClientInfo As ClientInfo) As Integer
        Return glGetGeneralProperty(oClientInfo, "FMSAccountTemplate")
    End Function
    ''' <summary>
    ''' Loads the template's header row from tsAccountTemplates and passes its BalanceDefinition
    ''' text, then its WinLossDefinition text, to BalanceFunctions.mlImportBalance.
    ''' gbImportAccountTemplate does not call this method.
    ''' </summary>
    Public Shared Function gbImportTemplateReports(ByVal oClientInfo As ClientInfo, ByVal lTemplateID As Integer) As Boolean
        Dim rs As Recordset = grsGetDBRecordset(oClientInfo, "*", "tsAccountTemplates", "TemplateID=" & lTemplateID, , , wfDataSourceSystem)
        Dim lResult As Integer

        If rs.EOF Then
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Dieser Kontenrahmen konnte nicht ermittelt werden."))
            Return False
        End If

        'import balance templates
        lResult = dorrador.BusinessTasks.Accounting.Balance.BalanceFunctions.mlImportBalance(oClientInfo, rs("BalanceDefinition").sValue)
        ' A zero result counts as failure, and returning here means the win/loss definition is not
        ' attempted.
        If lResult = 0 Then
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Fehler beim Importieren der Bilanzdefinition."))
            Return False
        End If

        'import winloss templates
        lResult = dorrador.BusinessTasks.Accounting.Balance.BalanceFunctions.mlImportBalance(oClientInfo, rs("WinLossDefinition").sValue)
        If lResult = 0 Then
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Fehler beim Importieren der GuV-Definition."))
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Links booking account names to impersonal accounts for the client's current division. Each
    ''' row's AccountNumber is resolved to an AccountID. Rows whose number is not found are skipped,
    ''' neither inserted nor updated.
    ''' </summary>
    Public Shared Function gbImportBookingAccounts(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal lTemplateID As Integer, ByVal bOverwriteExisting As Boolean) As Boolean
        Dim rs As Recordset = grsGetDBRecordset(oClientInfo, "*", "tsAccountTemplateBookingAccounts", "TemplateID=" & lTemplateID, , , wfDataSourceSystem)
        Dim sSql As String
        Dim lImpersonalAccountID As Integer
        Dim sWhere As String

        While Not rs.EOF
            ' The key is the name plus oClientProperties.lDivisionNr, so importing the same
            ' template under two divisions yields two sets of rows.
            sWhere = "AccountName=" & gsStr2Sql(rs("AccountName").sValue) & " AND DivisionNr=" & _
                    oClientInfo.oClientProperties.lDivisionNr
            lImpersonalAccountID = glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts", "AccountNumber=" & gsStr2Sql(rs("AccountNumber").sValue), 0, wfIgnoreUserClient)
            If lImpersonalAccountID Then
                If gbDBExists(oClientInfo, "AccountName", "tdBookingAccounts", sWhere, wfIgnoreUserClient) Then
                    If bOverwriteExisting Then
                        ' Overwriting only repoints ImpersonalAccountID; name and division form
                        ' the key and stay the same.
                        glDBUpdate(oClientInfo, "tdBookingAccounts", "ImpersonalAccountID=" & lImpersonalAccountID, sWhere)
                    End If
                Else
                    sSql = "INSERT INTO tdBookingAccounts(AccountName,DivisionNr,ImpersonalAccountID) " & _
                           "VALUES(" & gsStr2Sql(rs("AccountName").sValue) & ", " & oClientInfo.oClientProperties.lDivisionNr & _
                           ", " & lImpersonalAccountID & ") "
                    glDBExecute(oClientInfo, sSql)
                End If
            End If

            rs.MoveNext()
        End While

        Return True
    End Function
    Public Shared Function gbImportDefaultAccounts(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal lTemplateID As Integer, ByVal bOverwriteExisting As Boolean) As Boolean
        Dim rs As Recordset = grsGetDBRecordset(oClientInfo, "*", "tsAccountTemplateDefaultAccounts", "TemplateID=" & lTemplateID, , , wfDataSourceSystem)
        Dim sSql As String
        ' Never reassigned, so default accounts are matched and inserted under DivisionNr 0,
        ' unlike booking accounts, which use the client's division.
        Dim lDivision As Integer = 0
        Dim lPRevAcc As Integer
        Dim lPCDAcc As Integer
        Dim lPVATAcc As Integer
        Dim lSRevAcc As Integer
        Dim lSCDAcc As Integer
        Dim lSVATAcc As Integer
        Dim sWhere As String


        While Not rs.EOF
            ' Each of the six numbers is resolved separately with 0 as the fallback argument. An
            ' unknown number is therefore written as 0 instead of causing the row to be skipped as
            ' in gbImportBookingAccounts.
            lPRevAcc = glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts", "AccountNumber=" & gsStr2Sql(rs("PurchaseRevenueAccount").sValue), 0, wfIgnoreUserClient)
            lPCDAcc = glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts", "AccountNumber=" & gsStr2Sql(rs("PurchaseCashDiscountAccount").sValue), 0, wfIgnoreUserClient)
            lPVATAcc = glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts", "AccountNumber=" & gsStr2Sql(rs("PurchaseVATAccount").sValue), 0, wfIgnoreUserClient)
            lSRevAcc = glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts", "AccountNumber=" & gsStr2Sql(rs("SalesRevenueAccount").sValue), 0, wfIgnoreUserClient)
            lSCDAcc = glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts", "AccountNumber=" & gsStr2Sql(rs("SalesCashDiscountAccount").sValue), 0, wfIgnoreUserClient)
            lSVATAcc = glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts", "AccountNumber=" & gsStr2Sql(rs("SalesVATAccount").sValue), 0, wfIgnoreUserClient)

            sWhere = "DivisionNr=" & lDivision & " AND TaxKey=" & rs("TaxKey").lValue

            ' There is one row per division and TaxKey, and an update replaces all six account IDs
            ' together.
            If gbDBExists(oClientInfo, "AccID", "tdBookingDefaultAccounts", sWhere, wfIgnoreUserClient) Then
                If bOverwriteExisting Then
                    sSql = "PurchaseRevenueAccount=" & lPRevAcc & _
                    ",PurchaseCashDiscountAccount=" & lPCDAcc & _
                    ",PurchaseVATAccount=" & lPVATAcc & _
                    ",SalesRevenueAccount=" & lSRevAcc & _
                    ",SalesCashDiscountAccount=" & lSCDAcc & _
                    ",SalesVATAccount=" & lSVATAcc
                    glDBUpdate(oClientInfo, "tdBookingDefaultAccounts", sSql, sWhere)
                End If
            Else
                sSql = "INSERT INTO tdBookingDefaultAccounts " & _
                       "(AccID, DivisionNr, TaxKey, " & _
                       "  PurchaseRevenueAccount, PurchaseCashDiscountAccount, PurchaseVATAccount, " & _
                       "  SalesRevenueAccount, SalesCashDiscountAccount, SalesVATAccount) " & _
                       " VALUES (" & glGetNextRecordID(oClientInfo, "tdBookingDefaultAccounts") & ", " & _
                       lDivision & ", " & rs("TaxKey").lValue & ", " & _
                       lPRevAcc & ", " & lPCDAcc & ", " & lPVATAcc & ", " & lSRevAcc & ", " & lSCDAcc & ", " & lSVATAcc & _
                       ") "
                glDBExecute(oClientInfo, sSql)
            End If
            rs.MoveNext()
        End While

        Return True
    End Function
    ''' <summary>
    ''' Fills tdTaxAccounts with four resolved account IDs and the template's AccountTemplate text.
    ''' Unknown account numbers are stored as 0, as in gbImportDefaultAccounts, and no division is
    ''' involved.
    ''' </summary>
    Public Shared Function gbImportTaxAccounts(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal lTemplateID As Integer, ByVal bOverwriteExisting As Boolean) As Boolean
        Dim rs As Recordset = grsGetDBRecordset(oClientInfo, "*", "tsAccountTemplateTaxAccounts", "TemplateID=" & lTemplateID, , , wfDataSourceSystem)
        Dim sSql As String
        Dim lCDAcc As Integer
        Dim lCAcc As Integer
        Dim lTAcc As Integer
        Dim lIAcc As Integer
        Dim sAccountTemplate As String
        Dim sWhere As String

        While Not rs.EOF
            lIAcc = glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts", "AccountNumber=" & gsStr2Sql(rs("ImpersonalAccount").sValue), 0, wfIgnoreUserClient)
            lCAcc = glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts", "AccountNumber=" & gsStr2Sql(rs("ClearingAccount").sValue), 0, wfIgnoreUserClient)
            lTAcc = glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts", "AccountNumber=" & gsStr2Sql(rs("TaxAccount").sValue), 0, wfIgnoreUserClient)
            lCDAcc = glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts", "AccountNumber=" & gsStr2Sql(rs("CashDiscountAccount").sValue), 0, wfIgnoreUserClient)
            sAccountTemplate = rs("AccountTemplate").sValue


            ' Example: a template row with SalesTax 1 and TaxKey 9 updates or creates the
            ' tdTaxAccounts row matching exactly those two values.
            sWhere = "SalesTax=" & rs("SalesTax").lValue & " AND TaxKey=" & rs("TaxKey").lValue

            If gbDBExists(oClientInfo, "TaxKey", "tdTaxAccounts", sWhere, wfIgnoreUserClient) Then
                If bOverwriteExisting Then
                    sSql = "ImpersonalAccount=" & lIAcc & _
                           ",ClearingAccount=" & lCAcc & _
                           ",TaxAccount=" & lTAcc & _
                           ",CashDiscountAccount=" & lCDAcc & _
                           ",AccountTemplate=" & gsStr2Sql(sAccountTemplate)
                    glDBUpdate(oClientInfo, "tdTaxAccounts", sSql, sWhere)
                End If
            Else
                ' Unlike the other inserts, no record ID is generated; the row is identified only
                ' by TaxKey and SalesTax.
                sSql = "INSERT INTO tdTaxAccounts" & _
                       "(TaxKey,SalesTax,ImpersonalAccount,ClearingAccount, TaxAccount,CashDiscountAccount,AccountTemplate)" & _
                       "VALUES(" & _
                       rs("TaxKey").lValue & ", " & rs("SalesTax").lValue & ", " & _
                       lIAcc & ", " & lCAcc & ", " & lTAcc & ", " & lCDAcc & ", " & gsStr2Sql(sAccountTemplate) & ") "
                glDBExecute(oClientInfo, sSql)
            End If

            rs.MoveNext()
        End While

        Return True
    End Function

End Class
