Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions

''' <summary>
''' Creates customers by copying a template customer and its address. New IDs come from
''' RecordID, and 0 means nothing was copied.
''' </summary>
Public Class CustomerServicesT
	''' <summary>
	''' Kopiert einen Kunden anhand einer Kundenvorlage. Maßgebliche Stelle für die Kundenvorlage ist der Basisschlüssel
	''' Template_WebShopCustomer in tdGeneralProperties.
	''' </summary>
	Public Shared Function glCopyCustomerTemplate(ByVal oClientInfo As ClientInfo, ByVal sTempateName As String, Optional ByVal bComplete As Boolean = True) As Integer
		Dim lCustomerID As Integer
		Try
			' The template is always the customer named by the general property
			' Template_WebShopCustomer.
			lCustomerID = Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "Template_WebShopCustomer")
			Return glCopyCustomer(oClientInfo, lCustomerID, bComplete)
		Catch ex As Exception
			oClientInfo.LogSysEvent("Error in glCopyCustomerTemplate: " & ex.Message)
			Throw (ex)
		End Try
	End Function


	''' <summary>
	''' Kopiert einen Kunden und gibt die neue ID zurück. Es wird stets eine neue Adresse angelegt. 
	''' </summary>
	''' <param name="oClientInfo">ClientInfo-Instanz</param>
	''' <param name="lCustomerID">ID des zu kopierenden Kunden</param>
	''' <returns>ID der neuen Entität</returns>
	Public Shared Function glCopyCustomer(ByVal oClientInfo As ClientInfo, ByVal lCustomerID As Integer, Optional ByVal bComplete As Boolean = True) As Integer
		Dim lAddressID As Integer
		Dim lNewAddressID As Integer, lNewCustomerID As Integer
		Dim oRs As Recordset
		Dim sStmt As String, sSet As String, sSQL As String
		Try
			' The address and customer inserts run in one transaction, so a failure leaves
			' neither copy behind.
			oClientInfo.oDataConn.gbBeginTrans(oClientInfo)

			'Zunächst Adresse kopieren
			lAddressID = glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" & lCustomerID)
			sSQL = "SELECT * FROM tdAddresses WHERE AddressID = " & lAddressID
			oRs = grsGetDBRecordSetDirect(oClientInfo, sSQL)
			' If the template customer has no address row, the transaction is rolled back and
			' 0 is returned instead of an error.
			If oRs.EOF Then
				glCopyCustomer = 0
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
				Exit Function
			End If
			lNewAddressID = RecordID.glGetNextRecordID(oClientInfo, "tdAddresses")
			' The key is replaced before building the INSERT, so the copied row gets a new ID
			' instead of colliding with the template's row.
			oRs.Fields("AddressID").Value = lNewAddressID
			sStmt = gsGetInsertStmt(oRs, "tdAddresses")
			DataMethods2.glDBExecute(oClientInfo, sStmt)
			oRs = Nothing

			' Fields copied from the template are reset on the new row: the ERP link is
			' cleared and the creation data is set to the current user and time.
			sSet = "AddressERPID = NULL , " & _
				"CreationDate=" & gsDateTime2Sql(Date.Now) & ", " & _
				"CreationUser=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & ", " & _
				"ChangeDate=NULL, ChangeUser=NULL"
			DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", sSet, "AddressID=" & lNewAddressID)

			sSQL = "SELECT * FROM tdCustomers WHERE CustomerID = " & lCustomerID
			oRs = grsGetDBRecordSetDirect(oClientInfo, sSQL)
			If oRs.EOF Then
				glCopyCustomer = 0
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
				Exit Function
			End If
			lNewCustomerID = RecordID.glGetNextRecordID(oClientInfo, "tdCustomers")
			' The new customer points to the copied address, not to the template's address.
			oRs.Fields("AddressID").Value = lNewAddressID
			oRs.Fields("CustomerID").Value = lNewCustomerID
			oRs.Fields("CustomerERPID").Value = System.DBNull.Value
			sStmt = gsGetInsertStmt(oRs, "tdCustomers")
			DataMethods2.glDBExecute(oClientInfo, sStmt)
			oRs = Nothing

			sSet = " CreationDate=" & gsDateTime2Sql(Date.Now) & ", " & _
				"CreationUser=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & ", " & _
				"ChangeDate=NULL, ChangeUser=NULL"
			DataMethods2.glDBUpdate(oClientInfo, "tdCustomers", sSet, "CustomerID=" & lNewCustomerID)

			' A failed commit returns 0 rather than throwing.
			If oClientInfo.oDataConn.gbCommitTrans(oClientInfo) Then
				glCopyCustomer = lNewCustomerID
			Else
				glCopyCustomer = 0
			End If

		Catch ex As Exception
			oClientInfo.LogSysEvent("Error in glCopyCustomer: " & ex.Message)
			oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
			Throw (ex)
		End Try
	End Function

	''' <summary>
	''' Kopiert einen Kunden anhand einer Kundenvorlage. Maßgebliche Stelle für die Kundenvorlage ist entweder der Basisschlüssel
	''' Template_WebShopCustomer in tdGeneralProperties oder der Eintrag DefaultCustomer in tdCountries.
	''' </summary>
	Public Shared Function glCopyCustomerTemplate2(ByVal oClientInfo As ClientInfo, ByVal sTempateName As String, Optional sCountry As String = "", Optional ByVal bComplete As Boolean = True) As Long
		Dim lCustomerID As Integer
		Try
			' The template is looked up in this order: the country's DefaultCustomer, then the
			' DefaultCustomer of the country's group (matched by CountryGroupName), then the
			' general property. A value of 0 means the setting is not filled.
			If sCountry <> "" Then
				lCustomerID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "DefaultCustomer", "tdCountries", "CountryID=" & gsStr2Sql(sCountry))
				If lCustomerID = 0 Then
					'falls der Kunde bei dem Land nicht hinterlegt ist, prüfen, ob der Kunde bei der Länderzonen-Zuordnung hinterlegt ist.
					lCustomerID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "cg.DefaultCustomer", "tdCountryGroups cg INNER JOIN tdCountries c ON c.CountryGroup=cg.CountryGroupName", "c.CountryID=" & gsStr2Sql(sCountry))
				End If
			End If
			If lCustomerID = 0 Then lCustomerID = Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "Template_WebShopCustomer")
			Return glCopyCustomer(oClientInfo, lCustomerID, bComplete)
		Catch ex As Exception
			oClientInfo.LogSysEvent("Error in glCopyCustomerTemplate2: " & ex.Message)
			Throw (ex)
		End Try
	End Function
	
End Class
