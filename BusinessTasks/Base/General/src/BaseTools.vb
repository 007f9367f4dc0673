' Keeps each user's per-entity history of recently opened or saved record IDs and of past
' searches, and turns search text or stored search XML into SQL WHERE fragments. gsSearchHistory
' and gsGetAutoSearchClause are the entry points. They build per-view clauses through
' gsGetSearchClause and write the search back to tsEntitySearchHistory through
' gbUpdateEntitySearchHistory. Stored searches are XML documents with either one Auto node holding
' free text, or View<n> nodes plus an And flag. Successful results carry an "OK;" prefix, which
' lets callers tell a usable clause apart from a translated error text.
Option Strict Off
Option Explicit On

Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml


Public Class BaseTools
	''' <summary>
	''' Keeps a most-recent-first, comma-separated ID list in one row per entity and user, with
	''' bSave choosing which column is updated. On the first call for that pair a new row is
	''' inserted with just sID. After that, sID is moved to the front and earlier IDs follow in
	''' their old order, skipping blanks and copies of sID. At most 19 old IDs are kept, and copying
	''' stops at the first ID that would push the running length past 199. Example: stored "5,7,9"
	''' and sID "7" give "7,5,9".
	''' </summary>
	Public Shared Function gbUpdateEntityRecordHistory(ByVal oClientInfo As ClientInfo, ByVal sEntityName As String, ByVal sID As String, ByVal bSave As Boolean) As Boolean
		Dim sUser As String
		Dim sClause As String
		Dim sList As String
		Dim sField As String
		Dim avIDs() As String
		Dim lID As Integer
		Dim sIDs As FastString
		Dim lLen As Integer
		Dim lCount As Integer
		Dim sSQL As String
		
		sUser = oClientInfo.oClientProperties.sCurrentUser
		
		sClause = "EntityName=" & gsStr2Sql(sEntityName) & " AND UserName=" & gsStr2Sql(sUser)
		
		If bSave Then
			sField = "RecordSaveHistory"
		Else
			sField = "RecordHistory"
		End If
		
		If Not gbDBExists(oClientInfo, "EntityName", "tsEntityRecordHistory", sClause) Then
			sSQL = "INSERT INTO tsEntityRecordHistory(EntityName,UserName," & sField & ")VALUES(" & gsStr2Sql(sEntityName) & "," & gsStr2Sql(sUser) & "," & gsStr2Sql(sID) & ")"
			glDBExecute(oClientInfo, sSQL)
		Else
			sList = gsGetDBValue(oClientInfo, sField, "tsEntityRecordHistory", sClause)
			avIDs = Split(sList, ",")
			
			sIDs = New FastString
			
			sIDs.bAppend(sID)
			lLen = Len(sID)
			
			' lLen counts sID plus each kept ID and its comma, but the limit test does not add the
			' comma for the candidate ID.
			For lID = 0 To UBound(avIDs) Step 1
				If (avIDs(lID) <> sID) And (avIDs(lID) <> "") Then
					If lLen + Len(avIDs(lID)) > 199 Then Exit For
					If lCount >= 19 Then Exit For
					
					lCount = lCount + 1
					lLen = lLen + Len(avIDs(lID)) + 1
					
					sIDs.bAppend(",")
					sIDs.bAppend(avIDs(lID))
				End If
			Next 
			
			glDBUpdate(oClientInfo, "tsEntityRecordHistory", sField & "=" & gsStr2Sql(sIDs.sString), sClause)
		End If
		
		gbUpdateEntityRecordHistory = True
	End Function
	
	''' <summary>
	''' Records the search for the currently signed-in user by delegating to the overload that takes
	''' a user name.
	''' </summary>
	Public Shared Function gbUpdateEntitySearchHistory(ByVal oClientInfo As ClientInfo, ByVal sEntityName As String, ByVal sSearch As String) As Boolean
		Dim sUsername As String
		
		sUsername = oClientInfo.oClientProperties.sCurrentUser
		
		gbUpdateEntitySearchHistory = gbUpdateEntitySearchHistory(oClientInfo, sEntityName, sSearch, sUsername)
	End Function
	
	''' <summary>
	''' Rows are read in SearchID order, so the first row is treated as the oldest. Rows holding the
	''' same clause as sSearch are deleted and left out of the count, so repeating a search moves it
	''' to the newest position instead of duplicating it. If more than 19 other rows remain, the
	''' oldest one is deleted before the new row is inserted.
	''' </summary>
	Public Shared Function gbUpdateEntitySearchHistory(ByVal oClientInfo As ClientInfo, ByVal sEntityName As String, ByVal sSearch As String, ByVal sUserName As String) As Boolean
		Dim rs As Recordset
		Dim lSearchID As Integer
		Dim lIndex As Integer
		Dim lNextID As Integer
		Dim sSQL As String
		
		If sUserName = "" Then sUserName = oClientInfo.oClientProperties.sCurrentUser
		
		rs = grsGetDBRecordset(oClientInfo, "*", "tsEntitySearchHistory", "EntityName=" & gsStr2Sql(sEntityName) & " AND UserName=" & gsStr2Sql(sUserName), , "SearchID")
		
		If Not rs.EOF Then
			lSearchID = rs("SearchID").lValue
			Do While Not rs.EOF 
				lIndex = lIndex + 1
				
				If rs("SearchClause").sValue = sSearch Then
					glDBDelete(oClientInfo, "tsEntitySearchHistory", "SearchID=" & rs("SearchID").sValue)
					lIndex = lIndex - 1
				End If
				
				rs.MoveNext()
			Loop 
			
			If lIndex > 19 Then
				glDBDelete(oClientInfo, "tsEntitySearchHistory", "SearchID=" & CStr(lSearchID))
			End If
		End If
		
		rs.Close()
		' The clause is written with gbUpdateMemo after the insert rather than inside the INSERT
		' text, so the row must exist under lNextID first.
		lNextID = glGetNextRecordID(oClientInfo, "tsEntitySearchHistory")
		
		sSQL = "INSERT INTO tsEntitySearchHistory(SearchID,EntityName,UserName)VALUES(" & lNextID & "," & gsStr2Sql(sEntityName) & "," & gsStr2Sql(sUserName) & ")"
		glDBExecute(oClientInfo, sSQL)
		
		gbUpdateMemo(oClientInfo, "tsEntitySearchHistory", "SearchClause", sSearch, "SearchID=" & CStr(lNextID))
		
		gbUpdateEntitySearchHistory = True
	End Function
	
	
	''' <summary>
	''' Builds readable text for a stored search and returns "" when the ID is unknown or its XML
	''' fails to load. An Auto search becomes a translated template with $1 replaced by the search
	''' text. Otherwise each View&lt;n&gt; node becomes "&lt;translated view
	''' description&gt;='&lt;value&gt;'", joined by the translated word picked by the And flag.
	''' </summary>
	Public Shared Function gsGetSearchDesc(ByVal oClientInfo As ClientInfo, ByVal lSearchID As Integer) As String
		Dim rs As Recordset
		Dim sEntityName As String
		Dim oXmlDoc As XmlDocument
		Dim lEntityView As Integer
		Dim oNode As XmlNode
		Dim sTranslation As String
		Dim sLinkWord As String
		
		gsGetSearchDesc = ""
		
		rs = grsGetDBRecordset(oClientInfo, "*", "tsEntitySearchHistory", "SearchID=" & CStr(lSearchID))
		If rs.EOF Then
			rs.Close()
			Exit Function
		End If
		
		sEntityName = rs("EntityName").sValue
		
		oXmlDoc = New XmlDocument
		If Not oXmlDoc.loadXML(rs("SearchClause").sValue) Then
			rs.Close()
			Exit Function
		End If
		rs.Close()
		
		oNode = oXmlDoc.selectSingleNode("//Auto")
		If Not oNode Is Nothing Then
			gsGetSearchDesc = gsTranslate(oClientInfo, "Automatische Suche nach '$1'")
			gsGetSearchDesc = Replace(gsGetSearchDesc, "$1", oNode.text)
			
			Exit Function
		End If
		
		' An And value of "-1" (the VB True value) means the views are combined with AND, and any
		' other value means OR.
		If gsGetXMLSubNodeText(oXmlDoc.documentElement, "And") = "-1" Then
			sLinkWord = gsTranslate(oClientInfo, "und")
		Else
			sLinkWord = gsTranslate(oClientInfo, "oder")
		End If
		
		For Each oNode In oXmlDoc.documentElement.childNodes
			If Left(oNode.nodeName, 4) = "View" Then
				' The view index is the node name after the "View" prefix, so a node named View3
				' refers to EntityViewIndex 3.
				lEntityView = glCInt(Mid(oNode.nodeName, 5))
				sTranslation = gsGetDBValue(oClientInfo, "EntityViewDesc", "tsEntityViews", "EntityName=" & gsStr2Sql(sEntityName) & " AND EntityViewIndex=" & lEntityView, , gclngDBUserTempOrSys)
				
				If gsGetSearchDesc <> "" Then
					gsGetSearchDesc = gsGetSearchDesc & " " & sLinkWord & " "
				End If
				gsGetSearchDesc = gsGetSearchDesc & gsTranslate(oClientInfo, sTranslation) & "='" & oNode.text & "'"
			End If
		Next 
		
		
	End Function
	
	
	''' <summary>
	''' Turns user input for one entity view into a parenthesised WHERE fragment, or "" when the
	''' input is empty or the view is not found. When the SysSearch_Delimiter property is set, the
	''' input is split on it and the parts are ORed together. SearchFieldType picks the comparison:
	''' 0 is a prefix LIKE with * as wildcard, 1 an integer equality, 2 a numeric equality and 3 a
	''' date equality. Input that does not parse for types 1 to 3 yields "1=2", which matches no
	''' row. Example: type 0, field Name, input "ab*c" gives "(Name LIKE 'ab%c%')".
	''' </summary>
	Public Shared Function gsGetSearchClause(ByVal oClientInfo As ClientInfo, ByVal sEntity As String, ByVal lEntityView As Integer, ByVal sSearch As String) As String
		Dim rs As Recordset
		Dim sSQL As String
		Dim avSubSearch() As String
		Dim sSubClause As String
		Dim sSearchDelimiter As String
		Dim i As Integer
		Dim sIndexField As String
		
		gsGetSearchClause = ""
		
		sSearchDelimiter = gsGetGeneralProperty(oClientInfo, "SysSearch_Delimiter", "")
		
		sSQL = ""
		
		If sSearch <> "" Then
			rs = grsGetDBRecordset(oClientInfo, "SearchFieldType,SearchField", "tsEntityViews", "EntityName=" & gsStr2Sql(sEntity) & " AND EntityViewIndex=" & lEntityView, , , gclngDBUserTempOrSys)
			If Not rs.EOF Then
				If sSearchDelimiter <> "" Then
					avSubSearch = Split(sSearch, sSearchDelimiter)
				Else
					ReDim avSubSearch(0)
					avSubSearch(0) = sSearch
				End If
				
				For i = 0 To UBound(avSubSearch) Step 1
					sSearch = avSubSearch(i)
					
					Select Case rs.Fields("SearchFieldType").lValue
						Case 0
							sIndexField = gsGetDBValue(oClientInfo, "ExternalIndexField", "tsEntities", "EntityName=" & gsStr2Sql(sEntity), , gclngDBUserTempOrSys)
							' Only when the view searches the entity's external index field is the
							' input first passed through gsFormatBaseNumberSearch.
							If sIndexField = rs.Fields("SearchField").sValue Then
								sSearch = gsFormatBaseNumberSearch(oClientInfo, sSearch, sEntity)
							End If
							
							' Single quotes are doubled because the value is placed inside a SQL
							' string literal.
							sSearch = Replace(sSearch, "'", "''")
							sSearch = Replace(sSearch, "*", "%")
							sSubClause = rs.Fields("SearchField").sValue & " LIKE '" & sSearch & "%'"
						Case 1
							If IsNumeric(sSearch) Then
								sSubClause = rs.Fields("SearchField").sValue & " = " & CStr(glCInt(sSearch))
							Else
								sSubClause = "1=2"
							End If
						Case 2
							If IsNumeric(sSearch) Then
								' Str always writes a period as the decimal separator, whatever
								' the locale, so the numeric literal stays valid SQL.
								sSubClause = rs.Fields("SearchField").sValue & " = " & Str(gdCDbl(sSearch))
							Else
								sSubClause = "1=2"
							End If
						Case 3
							If IsDate(sSearch) Then
								sSubClause = rs.Fields("SearchField").sValue & " = " & gsDate2Sql(sSearch)
							Else
								sSubClause = "1=2"
							End If
					End Select
					
					' A SearchField that begins with EXISTS is left open in the view definition,
					' and the closing parenthesis is added after the comparison.
					If UCase(Left(sSubClause, 6)) = "EXISTS" Then
						sSubClause = sSubClause & ")"
					End If
					
					If sSQL = "" Then
						sSQL = "(" & sSubClause
					Else
						sSQL = sSQL & " OR " & sSubClause
					End If
				Next 
				If sSQL <> "" Then sSQL = sSQL & ")"
			End If
			rs.Close()
		End If
		
		' Double quotes are turned into &quot;, so the clause can be embedded in attribute text.
		sSQL = Replace(sSQL, """", "&quot;")
		gsGetSearchClause = sSQL
	End Function
	
	''' <summary>
	''' Runs free-text search across all views of an entity. The search is logged as an Auto entry,
	''' and a translated message with code (3) comes back, without an "OK;" prefix, when the entity
	''' is unknown. Without the EntityMultiSearch_&lt;entity&gt; property, views are tried in index
	''' order. The first view whose clause finds a row, after adding its DBClause and substituting
	''' the $Database$, $User$, $Division$ and $Language$ placeholders, wins. With the property set,
	''' the clauses of the listed views are ORed without any existence test. If nothing matches, the
	''' result is "OK;1=2".
	''' </summary>
	Public Shared Function gsGetAutoSearchClause(ByVal oClientInfo As ClientInfo, ByVal sEntity As String, ByVal sSearch As String) As String
		Dim myRs As Recordset
		Dim lCount As Integer
		Dim sSearchClause As String
		Dim sOKClause As String
		Dim sEntities As String
		Dim sEntityTable As String
		Dim sEntityField As String
		Dim sTestEntityTable As String
		Dim lDataSource As Integer
		Dim bMultiSearch As Boolean
		Dim sTestString As String
		Dim sMultiSearchEntities As String
		Dim sSearchParams As String
		
		gsGetAutoSearchClause = ""
		
		myRs = grsGetDBRecordset(oClientInfo, "DBTableName,DBIndexField,DataSource", "tsEntities", "EntityName=" & gsStr2Sql(sEntity), , , gclngDBUserTempOrSys)
		If myRs.EOF Then
			gsGetAutoSearchClause = gsTranslate(oClientInfo, "Fehler beim Auswerten der Suchparameter") & "(3)"
			myRs.Close()
			Exit Function
		End If
		
		sSearchParams = "<Search>" & "<Auto>" & gsXMLEncode(sSearch) & "</Auto>" & "</Search>"
		gbUpdateEntitySearchHistory(oClientInfo, sEntity, sSearchParams)
		
		sMultiSearchEntities = gsGetGeneralProperty(oClientInfo, "EntityMultiSearch_" & sEntity, Nothing)
		If sMultiSearchEntities <> "" Then
			bMultiSearch = True
		End If
		
		' Adding semicolons on both sides lets the InStr test below match whole view indexes only,
		' so ";1;" does not match inside ";12;".
		sMultiSearchEntities = ";" & sMultiSearchEntities & ";"
		
		sEntityTable = myRs(0).sValue
		sEntityField = myRs(1).sValue
		
		lDataSource = myRs(2).lValue
		myRs.Close()
		
		myRs = grsGetDBRecordset(oClientInfo, "EntityViewIndex,DBTables,DBClause", "tsEntityViews", "EntityName=" & gsStr2Sql(sEntity), , "EntityViewIndex", gclngDBUserTempOrSys)
		Do While Not myRs.EOF 
			sSearchClause = gsGetSearchClause(oClientInfo, sEntity, myRs(0).lValue, sSearch)
			
			' An empty DBTables value for a view means it searches the entity's own table.
			If myRs(1).sValue = "" Then
				sTestEntityTable = sEntityTable
			Else
				sTestEntityTable = myRs(1).sValue
			End If
			
			sTestString = sSearchClause
			
			If myRs(2).sValue <> "" Then
				sTestString = gsClauseAnd(sTestString, myRs(2).sValue)
			End If
			
			sTestString = Replace(sTestString, "$Database$", oClientInfo.oClientProperties.sCurrentDatabase)
			sTestString = Replace(sTestString, "$User$", oClientInfo.oClientProperties.sCurrentUser)
			sTestString = Replace(sTestString, "$Division$", CStr(oClientInfo.oClientProperties.lDivisionNr))
			sTestString = Replace(sTestString, "$Language$", oClientInfo.oClientProperties.sCurrentLanguage)
			
			sTestEntityTable = Replace(sTestEntityTable, "$Database$", oClientInfo.oClientProperties.sCurrentDatabase)
			sTestEntityTable = Replace(sTestEntityTable, "$User$", oClientInfo.oClientProperties.sCurrentUser)
			sTestEntityTable = Replace(sTestEntityTable, "$Division$", CStr(oClientInfo.oClientProperties.lDivisionNr))
			sTestEntityTable = Replace(sTestEntityTable, "$Language$", oClientInfo.oClientProperties.sCurrentLanguage)
			
			If bMultiSearch Then
				If InStr(1, sMultiSearchEntities, ";" & myRs(0).lValue & ";") Then
					sOKClause = gsClauseOr(sOKClause, sSearchClause)
				End If
			Else
				If gbDBExists(oClientInfo, sEntityTable & "." & sEntityField, sTestEntityTable, sTestString, lDataSource) Then
					' The returned clause is the plain view clause, so DBClause and placeholder
					' values are used only for the existence test.
					gsGetAutoSearchClause = "OK;" & sSearchClause
					myRs.Close()
					Exit Function
				End If
			End If
			
			myRs.MoveNext()
		Loop 
		myRs.Close()
		
		If sOKClause <> "" Then
			gsGetAutoSearchClause = "OK;" & sOKClause
		Else
			gsGetAutoSearchClause = "OK;" & "1=2"
		End If
	End Function
	
	''' <summary>
	''' Rebuilds the WHERE clause for a stored search ID. It returns a translated message without
	''' "OK;" when no ID is given, when the stored clause is empty (4) or when the XML fails to load
	''' (5). Auto searches are handed to gsGetAutoSearchClause, which logs the search again. View
	''' searches are joined with And or Or by the And flag and wrapped as "OK;(...)".
	''' </summary>
	Public Shared Function gsSearchHistory(ByVal oClientInfo As ClientInfo, ByVal sEntity As String, ByVal lSearchID As Integer) As String
		Dim bANDLink As Boolean
		Dim sSearch As String
		Dim sSearchClause As String
		Dim lEntityView As Integer
		Dim oXmlDoc As XmlDocument
		Dim oNode As XmlNode
		
		gsSearchHistory = ""
		
		If lSearchID = 0 Then
			gsSearchHistory = gsTranslate(oClientInfo, "Bitte wählen Sie einen Datensatz aus.")
			Exit Function
		End If
		
		sSearch = gsGetDBValue(oClientInfo, "SearchClause", "tsEntitySearchHistory", "SearchID=" & lSearchID)
		
		If sSearch = "" Then
			gsSearchHistory = gsTranslate(oClientInfo, "Fehler beim Auswerten der Suchparameter") & "(4)"
			Exit Function
		End If
		
		oXmlDoc = New XmlDocument
		If Not oXmlDoc.loadXML(sSearch) Then
			gsSearchHistory = gsTranslate(oClientInfo, "Fehler beim Auswerten der Suchparameter") & "(5)"
			Exit Function
		End If
		
		oNode = oXmlDoc.selectSingleNode("//Auto")
		If Not oNode Is Nothing Then
			gsSearchHistory = gsGetAutoSearchClause(oClientInfo, sEntity, oNode.text)
			Exit Function
		End If
		
		If gsGetXMLSubNodeText(oXmlDoc.documentElement, "And") = "-1" Then
			bANDLink = True
		End If
		
		For Each oNode In oXmlDoc.documentElement.childNodes
			If Left(oNode.nodeName, 4) = "View" Then
				lEntityView = glCInt(Mid(oNode.nodeName, 5))
				sSearchClause = gsGetSearchClause(oClientInfo, sEntity, lEntityView, oNode.text)
				If sSearchClause <> "" Then
					If gsSearchHistory <> "" Then
						If bANDLink Then
							gsSearchHistory = gsSearchHistory & " And "
						Else
							gsSearchHistory = gsSearchHistory & " Or "
						End If
					End If
					gsSearchHistory = gsSearchHistory & sSearchClause
				End If
			End If
		Next 
		
		' If no view produced a clause, "1=1" matches every row and the history is not touched.
		' Otherwise the search is saved again so that it moves to the newest position.
		If gsSearchHistory = "" Then
			gsSearchHistory = "1=1"
		Else
			gbUpdateEntitySearchHistory(oClientInfo, sEntity, sSearch)
		End If
		
		gsSearchHistory = "OK;(" & gsSearchHistory & ")"
	End Function
End Class
