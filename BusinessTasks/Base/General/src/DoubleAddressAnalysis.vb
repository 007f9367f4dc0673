' Runs a duplicate-address search as a server process and stores its results in
' tdDoubleAddressAnalysis. When the process opens, the result table is emptied, so pairs from an
' earlier run do not remain. bGetItemList picks the address IDs that match the range and group
' filters in the XML parameters. bProcessItem takes one of those IDs, loads that address's
' comparable fields into a DynamicObject and passes it to DoubleCheck.gbDoubleCheck. It then
' records each match it finds as a main/sub pair.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.BasicFunctions

Public Class DoubleAddressAnalysis
	Implements Sys.Main.IServerProcess

	Public function bOpenServerProcess(oClientInfo as ClientInfo, sParams as string) as boolean Implements Sys.Main.IServerProcess.bOpenServerProcess
        
		Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdDoubleAddressAnalysis", "")

		Return true
    End Function

	Public Function bOpenBatch(ByVal oClientInfo As ClientInfo, sParams As String, oParams As DynamicObject) as Boolean Implements Sys.Main.IServerProcess.bOpenBatch
		Return True
    End Function

    Public Function bCloseBatch(ByVal oClientInfo As ClientInfo, sParams As String, oParams As DynamicObject) as Boolean Implements Sys.Main.IServerProcess.bCloseBatch
        Return True
    End Function

    Public Function bCloseServerProcess(ByVal oClientInfo As ClientInfo, sParams As String, bCancel As Boolean) as Boolean Implements Sys.Main.IServerProcess.bCloseServerProcess
        Return True
    End Function

    ''' <summary>
    ''' Ermittelt die zu verarbeitenden Adressen
    ''' </summary>
    Public Function bGetItemList(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByRef sItemList As String) as Boolean Implements Sys.Main.IServerProcess.bGetItemList
        Dim oFS As FastString = New FastString
		Dim oRs As Recordset
		Dim bFirst As Boolean
		Dim sClause As String = ""
		Dim sMap As String

		'Clauses
		sMap = "txtNumberFromExt:AddressNumber>='$1';" & _
				"txtNumberToExt:AddressNumber<='$1'"
		' Each map entry pairs a parameter name with a condition template whose $1 takes that
		' parameter's value, and gsClauseAnd joins the resulting conditions onto the clause.
		sClause = gsClauseAnd(sClause, Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sMap, sParams))

		sMap = "txtMatchcodeFrom:Matchcode>='$1';" & _
				"txtMatchcodeTo:Matchcode<='$1';" & _
				"txtPostalCodeFrom:PostalCode>='$1';" & _
				"txtPostalCodeTo:PostalCode<='$1';" & _
				"cboAddressGroups:AddressGroup='$1'"
		sClause = gsClauseAnd(sClause, Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sMap, sParams))

		oRs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "AddressID", "tdAddresses", sClause, "", "AddressID")
        ' bFirst starts False and is set after the first ID, so a semicolon goes before every ID
        ' except the first, e.g. "3;8;15".
        Do Until oRs.EOF
            If bFirst Then
                oFS.bAppend(";")
            Else
                bFirst = True
            End If
            oFs.bAppend(oRs.Item(0).sValue)
            oRs.MoveNext()
        Loop
        sItemList = oFs.sString

        Return True
    End Function

    ''' <summary>
    ''' Verarbeitung einer Adresse: doppelte Adressen ermitteln und eintragen
    ''' </summary>
    Public Function bProcessItem(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal oParams As DynamicObject, ByVal sItemID As String) as Boolean Implements Sys.Main.IServerProcess.bProcessItem
        Dim sDoublettes() As String
		Dim i As Integer, lMainAddressID As Integer, lSubAddressID As Integer
        Dim oDyn As New Sys.Tools.DynamicObject()
        Dim oRs As Recordset, sTemp As String
		Dim sIDs As String = ""
		Dim sMap As String
		Dim sStmt As String

		lMainAddressID = glCInt(sItemID)
		' The double check looks up its configured check fields by name in oDyn, so those fields
		' need to be among these loaded columns.
		sMap = "City,Country,Email,FaxNr,Homepage,Name1,Name2,PhoneNr,POBox,POPostalCode,PostalCode,Street,Street2"
		oRs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, sMap, "tdAddresses", "AddressID=" & lMainAddressID)

		'Wenn die Person in der Zwischenzeit gelöscht wurde, dann
		'einfach zur nächsten Person springen
		If oRs.EOF Then			
			' Returning True for a missing address lets the process go on to the next item instead
			' of failing.
			Return True
		End If

		DynamicObjectTools.gbInit(oDyn, oRs)

		'Doppelte Checken
		DoubleCheck.gbDoubleCheck(oClientInfo, 1000, oDyn, sIDs)
		If sIDs = "" Then			
			Return True
		End If

		'doppelte Adressen eintragen
		sDoublettes = Split(sIDs, ";")
		For i = 0 To UBound(sDoublettes)
			lSubAddressID = glCInt(sDoublettes(i))
			' The main address matches its own values, so it comes back in sIDs and is skipped
			' here; e.g. main 12 with sIDs "5;12;40" writes the pairs (12,5) and (12,40).
			If lMainAddressID <> lSubAddressID Then
				sTemp = "MainAddressID=" & CStr(lMainAddressID) & " AND " & _
							"SubAddressID=" & CStr(lSubAddressID)
				' Checking for an existing pair keeps the same pair from being inserted twice;
				' when address 5 is processed later, the reverse pair (5,12) may also be stored.
				If Not gbDBExists(oClientInfo, "MainAddressID", "tdDoubleAddressAnalysis", sTemp) Then
					sStmt = "INSERT INTO tdDoubleAddressAnalysis(MainAddressID,SubAddressID) " & _
							" VALUES (" & lMainAddressID & "," & lSubAddressID & ")"
					Sys.Data.DataMethods2.glDBExecute(oClientInfo, sStmt)
				End If
			End If
		Next

        Return True
    End Function

End Class
