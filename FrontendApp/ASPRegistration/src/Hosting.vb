' Sends user and hosting requests to a SaaS partner whose ID is stored under the setting
' 'SaaSPartnerID' in tsSettings. The public methods read that ID first (the short overloads
' through their longer ones) and stop with a failure value when it is 0. Otherwise they build an
' XML parameter string and pass it to gbSendPartnerMethod with a method name: CheckUserName,
' CreateUser, TransferUserData or UpdateHosting. The private ms* helpers assemble that XML from
' the business data source, the current database and, where a second ClientInfo is given, a
' hosting database. No state is kept between calls; each call reads what it needs again.
Option Strict Off

Imports dorrador.Sys.Main.BusinessLinks
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums

''' <summary>
''' Methods used for development purposes. They are executed thorugh a script, NOT by a Delphi client!!
''' </summary>
Public Class Hosting

	''' <summary>
	''' Returns True whenever the partner call itself succeeds and passes its answer back unchanged
	''' in sResponse, so True does not mean the name was accepted. On failure sResponse gets the
	''' prefix 'ERROR: ' (with a space) and the function ends without Return, which yields False.
	''' </summary>
	Public Shared Function bCheckUserName(ByVal oClientInfo As ClientInfo, ByVal sUserName As String, ByRef sResponse As String) As Boolean
		Dim nHostingSaaSID As Integer
		Dim sResp As String = ""
		Dim bHosting As Boolean = True

		'Search partner ID
		nHostingSaaSID = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" & gsStr2Sql("SaaSPartnerID"), 0, wfEnumDataSources.eBusiness)

		' A partner ID of 0 is treated as a missing setting, and nothing is sent.
		If nHostingSaaSID = 0 Then
			sResponse = "ERROR: Entry 'SaaSPartnerID' in tsSettings does not exists!"
			oClientInfo.LogSysEvent("Entry 'SaaSPartnerID' in tsSettings does not exists!")
			Return False
		End If

		Dim sParams As String
		' bHosting is always True here, and concatenating a Boolean writes its string form, so the
		' request carries <Hosting>True</Hosting>.
		sParams = msGetXMLUserName(sUserName, bHosting)

		'Check instance
		If gbSendPartnerMethod(oClientInfo, nHostingSaaSID, "CheckUserName", sParams, 0, 0, sResp) Then
			sResponse = sResp
			oClientInfo.LogSysEvent("bCheckUserNameResp:" & sResponse)
			Return True
		Else
			sResponse = "ERROR: " & sResp
			' The sent XML is logged only on failure, next to the partner's answer.
			oClientInfo.LogSysEvent("bCheckUserNameResp:" & sResponse & " XML:" & sParams)
		End If
	End Function

	''' <summary>
	''' Only a partner answer of exactly 'OK' gives True. Any other text, including an 'ERROR: ...'
	''' response, falls into the empty Else, and the function returns the default False. The Boolean
	''' returned by the three-argument overload is ignored; only its response text is compared.
	''' </summary>
	Public Shared Function bCheckUserName(ByVal oClientInfo As ClientInfo, ByVal sUserName As String) As Boolean
		Dim sResponse As String = ""

		bCheckUserName(oClientInfo, sUserName, sResponse)
		If sResponse = "OK" Then
			Return True
		Else

		End If
	End Function

	''' <summary>
	''' Passes sXML to CreateUser unchanged and returns text rather than a Boolean. That text is the
	''' partner's answer on success, 'ERROR:' plus that answer on failure, or just 'ERROR' when no
	''' partner ID is configured.
	''' </summary>
	Public Shared Function sCreateUser(ByVal oClientInfo As ClientInfo, ByVal sXML As String) As String
		Dim nHostingSaaSID As Integer
		Dim sResult As String = ""

		'Search partner ID
		nHostingSaaSID = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" & gsStr2Sql("SaaSPartnerID"), 0, wfEnumDataSources.eBusiness)

		If nHostingSaaSID = 0 Then
			oClientInfo.LogSysEvent("Entry 'SaaSPartnerID' in tsSettings does not exists!")
			Return "ERROR"
		End If

		If gbSendPartnerMethod(oClientInfo, nHostingSaaSID, "CreateUser", sXML, 0, 0, sResult) Then
			Return sResult
		Else
			Return "ERROR:" & sResult
		End If

	End Function

	''' <summary>
	''' Only the user name goes through gsXMLEncode. For user demo the result is
	''' &lt;Params&gt;&lt;UserData&gt;&lt;UserName&gt;demo&lt;/UserName&gt;&lt;/UserData&gt;&lt;Options&gt;&lt;Hosting&gt;True&lt;/Hosting&gt;&lt;/Options&gt;&lt;/Params&gt;.
	''' </summary>
	Private Shared Function msGetXMLUserName(ByVal sUserName As String, ByVal bHosting As Boolean) As String
		Dim sXML As String
		sXML = "<Params><UserData><UserName>" & Sys.Xml.XmlFunctions.gsXMLEncode(sUserName) & "</UserName></UserData>" & _
		 "<Options><Hosting>" & bHosting & "</Hosting></Options>" & _
		 "</Params>"
		Return sXML

	End Function

	''' <summary>
	''' The partner ID and the user rows are read through oClientInfo, but TransferUserData is sent
	''' through oClientHosting. On failure sResponse gets 'ERROR:', the sent XML is logged, and the
	''' function returns False by reaching its end.
	''' </summary>
	Public Shared Function bCreateUserData(ByVal oClientInfo As ClientInfo, ByVal oClientHosting As ClientInfo, ByVal sUserName As String, ByRef sResponse As String) As Boolean
		Dim nHostingSaaSID As Integer
		Dim sResult As String = ""

		'Search partner ID
		nHostingSaaSID = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" & gsStr2Sql("SaaSPartnerID"), 0, wfEnumDataSources.eBusiness)

		If nHostingSaaSID = 0 Then
			oClientInfo.LogSysEvent("Entry 'SaaSPartnerID' in tsSettings does not exists!")
			Return False
		End If

		Dim sParams As String
		sParams = msGetXMLUserData(oClientInfo, oClientHosting, sUserName)

		If gbSendPartnerMethod(oClientHosting, nHostingSaaSID, "TransferUserData", sParams, 0, 0, sResult) Then
			sResponse = sResult
			Return True
		Else
			sResponse = "ERROR:" & sResult
			oClientInfo.LogSysEvent("TransferUserData:" & sParams)
		End If
	End Function

	''' <summary>
	''' Builds a DlgParams document with one section per table. The tsUsers section is selected by
	''' user name, but tsUserDatabases and tsUserEditions are both keyed by the user's initials
	''' looked up first. The three ts sections are written even when no row matches; tdHosting is
	''' added only when oClientHosting is given and holds the row.
	''' </summary>
	Private Shared Function msGetXMLUserData(ByVal oClientInfo As ClientInfo, ByVal oClientHosting As ClientInfo, ByVal sUserName As String) As String
		Dim nHostingID As Integer
		Dim rs As Recordset
		Dim sInitials As String
		Dim sDB_Init As String

		' HostingID comes from the current database's general properties (FiscalYear=0,
		' DivisionNr=0) and then serves as the key into tdHosting of the hosting database.
		nHostingID = glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "FiscalYear=0 AND DivisionNr=0 AND PropertyName='HostingID'", 0, wfEnumDataSources.eDatabase)

		'Search user data
		sInitials = gsGetDBValue(oClientInfo, "UserInitials", "tsUsers", "UserName=" & gsStr2Sql(sUserName), "", wfEnumDataSources.eBusiness)
		sDB_Init = "<DlgParams>" & vbCrLf & "<tsUsers>" & vbCrLf
		rs = grsGetDBRecordset(oClientInfo, "*", "tsUsers", "UserName=" & gsStr2Sql(sUserName), "", "", wfEnumDataSources.eBusiness)
		sDB_Init &= gsRecord2Xml(rs, True)
		' Each recordset is closed right after conversion, before rs is reused for the next table.
		rs.Close()
		sDB_Init &= "</tsUsers>" & vbCrLf

		sDB_Init &= "<tsUserDatabases>" & vbCrLf
		rs = grsGetDBRecordset(oClientInfo, "*", "tsUserDatabases", "UserID=" & gsStr2Sql(sInitials), "", "", wfEnumDataSources.eBusiness)
		sDB_Init &= gsRecord2Xml(rs, True)
		rs.Close()
		sDB_Init &= "</tsUserDatabases>" & vbCrLf

		sDB_Init &= "<tsUserEditions>" & vbCrLf
		rs = grsGetDBRecordset(oClientInfo, "*", "tsUserEditions", "UserName=" & gsStr2Sql(sInitials), "", "", wfEnumDataSources.eBusiness)
		sDB_Init &= gsRecord2Xml(rs, True)
		rs.Close()
		sDB_Init &= "</tsUserEditions>" & vbCrLf

		If Not oClientHosting Is Nothing Then
			If gbDBExists(oClientHosting, "HostingID", "tdHosting", "HostingID=" & nHostingID, wfEnumDataSources.eDatabase) Then
				sDB_Init &= "<tdHosting>" & vbCrLf
				rs = grsGetDBRecordset(oClientHosting, "*", "tdHosting", "HostingID=" & nHostingID, "", "", wfEnumDataSources.eDatabase)
				sDB_Init &= gsRecord2Xml(rs, True)
				rs.Close()
				sDB_Init &= "</tdHosting>" & vbCrLf
			End If
		End If
		sDB_Init &= "</DlgParams>" & vbCrLf
		Return sDB_Init
	End Function

	''' <summary>
	''' Convenience overload that discards the partner's response text.
	''' </summary>
	Public Shared Function bUpdateHostingData(ByVal oClientInfo As ClientInfo, ByVal oClientHosting As ClientInfo, ByVal sMethod As String) As Boolean
		'Nur HostingID möglich
		Dim sResp As String = ""
		Return bUpdateHostingData(oClientInfo, oClientHosting, sMethod, sResp)
	End Function

	''' <summary>
	''' The document has three parts in fixed order: the Method block naming sMethod, the hosting
	''' tables, then PackageData. As in bCreateUserData, the partner ID comes through oClientInfo
	''' while UpdateHosting goes out through oClientHosting.
	''' </summary>
	Public Shared Function bUpdateHostingData(ByVal oClientInfo As ClientInfo, ByVal oClientHosting As ClientInfo, ByVal sMethod As String, ByRef sResponse As String) As Boolean
		Dim nHostingSaaSID As Integer
		Dim sResult As String = ""
		Dim sParams As String

		'Search partner ID
		nHostingSaaSID = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" & gsStr2Sql("SaaSPartnerID"), 0, wfEnumDataSources.eBusiness)

		If nHostingSaaSID = 0 Then
			oClientInfo.LogSysEvent("Entry 'SaaSPartnerID' in tsSettings does not exists!")
			Return False
		End If

		sParams = "<DlgParams>" & vbCrLf & _
		 "<Method>" & vbCrLf & _
			 "<MethodName>" & sMethod & "</MethodName>" & vbCrLf & _
		 "</Method>" & vbCrLf & _
		 msGetXMLHostingData(oClientInfo, oClientHosting) & _
		 msGetXMLPackageData(oClientInfo) & _
		 "</DlgParams>" & vbCrLf

		If gbSendPartnerMethod(oClientHosting, nHostingSaaSID, "UpdateHosting", sParams, 0, 0, sResult) Then
			sResponse = sResult
			Return True
		Else
			sResponse = "ERROR:" & sResult
			oClientInfo.LogSysEvent("UpdateHosting:" & sParams)
		End If
	End Function

	''' <summary>
	''' Follows a key chain: the current database's HostingID gives the tdHosting row, its LeadID
	''' gives the lead, and that lead's AddressID selects the company tables. Without oClientHosting
	''' only tdGeneralProperties is returned.
	''' </summary>
	Private Shared Function msGetXMLHostingData(ByVal oClientInfo As ClientInfo, ByVal oClientHosting As ClientInfo) As String
		Dim nHostingID, nLeadID, nAddressID As Integer
		Dim rs As Recordset
		Dim sTables As String

		'Search hosting
		nHostingID = glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "FiscalYear=0 AND DivisionNr=0 AND PropertyName='HostingID'", 0, wfEnumDataSources.eDatabase)

		' This section is always written, with just the name and value columns of every property
		' row for FiscalYear=0 and DivisionNr=0. It uses gsRecordset2Xml, while the other sections
		' use gsRecord2Xml.
		sTables = "<tdGeneralProperties>" & vbCrLf
		rs = grsGetDBRecordset(oClientInfo, "PropertyName,PropertyValue", "tdGeneralProperties", "FiscalYear=0 AND DivisionNr=0", "", "", wfEnumDataSources.eDatabase)
		sTables &= gsRecordset2Xml(rs, True) 'works with recordsets without fielden too
		rs.Close()
		sTables &= "</tdGeneralProperties>" & vbCrLf

		'Search hosting data
		If Not oClientHosting Is Nothing Then
			If gbDBExists(oClientHosting, "HostingID", "tdHosting", "HostingID=" & nHostingID, wfEnumDataSources.eDatabase) Then
				sTables &= "<tdHosting>" & vbCrLf
				rs = grsGetDBRecordset(oClientHosting, "*", "tdHosting", "HostingID=" & nHostingID, "", "", wfEnumDataSources.eDatabase)
				sTables &= gsRecord2Xml(rs, True)
				rs.Close()
				sTables &= "</tdHosting>" & vbCrLf
			End If

			' LeadID and AddressID are read even when the tdHosting row was not found above; the
			' later sections then depend only on their own gbDBExists checks.
			nLeadID = glGetDBValue(oClientHosting, "LeadID", "tdHosting", "HostingID=" & nHostingID, 0, wfEnumDataSources.eDatabase)

			'Futher get the data of the company
			nAddressID = glGetDBValue(oClientHosting, "AddressID", "tdLeads", "LeadID=" & nLeadID, 0, wfEnumDataSources.eDatabase)
			If gbDBExists(oClientHosting, "AddressID", "tdAddresses", "AddressID=" & nAddressID, wfEnumDataSources.eDatabase) Then
				sTables &= "<tdAddresses>" & vbCrLf
				rs = grsGetDBRecordset(oClientHosting, "*", "tdAddresses", "AddressID=" & nAddressID, "", "", wfEnumDataSources.eDatabase)
				sTables &= gsRecord2Xml(rs, True)
				rs.Close()
				sTables &= "</tdAddresses>" & vbCrLf
			End If
			' Contacts, customers, leads and prospects are all selected by the company's
			' AddressID, not by the lead. Each section appears only when gbDBExists finds a
			' matching row, so tables without matches leave no empty tags.
			If gbDBExists(oClientHosting, "ContactID", "tdContacts", "AddressID=" & nAddressID, wfEnumDataSources.eDatabase) Then
				sTables &= "<tdContacts>" & vbCrLf
				rs = grsGetDBRecordset(oClientHosting, "*", "tdContacts", "AddressID=" & nAddressID, "", "", wfEnumDataSources.eDatabase)
				sTables &= gsRecord2Xml(rs, True)
				rs.Close()
				sTables &= "</tdContacts>" & vbCrLf
			End If
			If gbDBExists(oClientHosting, "CustomerID", "tdCustomers", "AddressID=" & nAddressID, wfEnumDataSources.eDatabase) Then
				sTables &= "<tdCustomers>" & vbCrLf
				rs = grsGetDBRecordset(oClientHosting, "*", "tdCustomers", "AddressID=" & nAddressID, "", "", wfEnumDataSources.eDatabase)
				sTables &= gsRecord2Xml(rs, True)
				rs.Close()
				sTables &= "</tdCustomers>" & vbCrLf
			End If
			If gbDBExists(oClientHosting, "LeadID", "tdLeads", "AddressID=" & nAddressID, wfEnumDataSources.eDatabase) Then
				sTables &= "<tdLeads>" & vbCrLf
				rs = grsGetDBRecordset(oClientHosting, "*", "tdLeads", "AddressID=" & nAddressID, "", "", wfEnumDataSources.eDatabase)
				sTables &= gsRecord2Xml(rs, True)
				rs.Close()
				sTables &= "</tdLeads>" & vbCrLf
			End If
			' Business links are keyed by InternalLeadID equal to the hosting row's LeadID, not by
			' the address.
			If gbDBExists(oClientHosting, "InternalLeadID", "tdLeadBusinessLinks", "InternalLeadID=" & nLeadID, wfEnumDataSources.eDatabase) Then
				sTables &= "<tdLeadBusinessLinks>" & vbCrLf
				rs = grsGetDBRecordset(oClientHosting, "*", "tdLeadBusinessLinks", "InternalLeadID=" & nLeadID, "", "", wfEnumDataSources.eDatabase)
				sTables &= gsRecord2Xml(rs, True)
				rs.Close()
				sTables &= "</tdLeadBusinessLinks>" & vbCrLf
			End If
			If gbDBExists(oClientHosting, "ProspectID", "tdProspects", "AddressID=" & nAddressID, wfEnumDataSources.eDatabase) Then
				sTables &= "<tdProspects>" & vbCrLf
				rs = grsGetDBRecordset(oClientHosting, "*", "tdProspects", "AddressID=" & nAddressID, "", "", wfEnumDataSources.eDatabase)
				sTables &= gsRecord2Xml(rs, True)
				rs.Close()
				sTables &= "</tdProspects>" & vbCrLf
			End If
		End If
		Return sTables
	End Function

	''' <summary>
	''' Describes the package of the database the client is currently working in, taken from its
	''' tsDatabases row in the business data source.
	''' </summary>
	Private Shared Function msGetXMLPackageData(ByVal oClientInfo As ClientInfo) As String
		'Nur HostingID möglich
		Dim nHostingID As Integer
		Dim nPackageID As Integer
		Dim nUserCount1, nUserCount3, nUserCount5, nUserCount10 As Integer
		Dim sDB_Init As String
		Dim sUserName As String
		Dim sDatabase As String

		'Search hosting
		nHostingID = glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "FiscalYear=0 AND DivisionNr=0 AND PropertyName='HostingID'", 0, wfEnumDataSources.eDatabase)

		sUserName = oClientInfo.oClientProperties.sCurrentUser
		sDatabase = oClientInfo.oClientProperties.sCurrentDatabase

		' The package ID and the four user counts come from five separate lookups on the same
		' tsDatabases row, keyed by the current database name. Any value not found stays 0.
		nPackageID = glGetDBValue(oClientInfo, "PackageID", "tsDatabases", "DatabaseName=" & gsStr2Sql(sDatabase), 0, wfEnumDataSources.eBusiness)

		'Search package data
		nUserCount1 = glGetDBValue(oClientInfo, "UserCount1", "tsDatabases", "DatabaseName=" & gsStr2Sql(sDatabase), 0, wfEnumDataSources.eBusiness)
		nUserCount3 = glGetDBValue(oClientInfo, "UserCount3", "tsDatabases", "DatabaseName=" & gsStr2Sql(sDatabase), 0, wfEnumDataSources.eBusiness)
		nUserCount5 = glGetDBValue(oClientInfo, "UserCount5", "tsDatabases", "DatabaseName=" & gsStr2Sql(sDatabase), 0, wfEnumDataSources.eBusiness)
		nUserCount10 = glGetDBValue(oClientInfo, "UserCount10", "tsDatabases", "DatabaseName=" & gsStr2Sql(sDatabase), 0, wfEnumDataSources.eBusiness)

		' Integers are written in plain decimal form; for example, PackageID 2 with counts 5, 0,
		' 1, 0 gives <PackageID>2</PackageID>, then the name from gsGetPackageName, then
		' <UserCount1>5</UserCount1><UserCount3>0</UserCount3><UserCount5>1</UserCount5><UserCount10>0</UserCount10>.
		sDB_Init = "<PackageData><PackageID>" & nPackageID & "</PackageID>" _
		& "<PackageName>" & gsGetPackageName(nPackageID) & "</PackageName>" _
		& "<UserCount1>" & nUserCount1 & "</UserCount1>" _
		& "<UserCount3>" & nUserCount3 & "</UserCount3>" _
		& "<UserCount5>" & nUserCount5 & "</UserCount5>" _
		& "<UserCount10>" & nUserCount10 & "</UserCount10></PackageData>"
		Return sDB_Init

	End Function

End Class
