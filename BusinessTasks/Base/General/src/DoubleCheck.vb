' Finds duplicate records of an entity and merges one address into another. gbDoubleCheck reads
' the entity's table and key field from tsEntities, then builds one AND-clause for each LineNumber
' group in tsDoubleCheckFields. It collects the distinct keys matched by any group.
' gbCombineAddresses works inside one transaction and rolls back on any failed step. It moves
' every reference listed in tsAddressCombine from the sub address to the target, merges the
' address attribute rows and writes a journal entry. It deletes the sub address last.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools.StringFunctions

Public Class DoubleCheck

    ''' <summary>
    '''     Doppelte Check durchführen
    ''' </summary>
    ''' <param name="sIDs">Ids der doppelten Einträge</param>
    Public Shared Function gbDoubleCheck(ByVal oClientInfo As Sys.Data.ClientInfo, _
                        ByVal lEntityID As Integer, _
                        ByVal oDyn As DynamicObject, _
                        ByRef sIDs As String) As Boolean
        Dim oRsCheck As Recordset
        Dim oRsFields As Recordset
        Dim oRsKeyFields As Recordset
		Dim lID As Integer
		Dim sClause As String
		Dim sDBKeyField As String 'Schlüsselfeld der Entität (DBIndexField aus tsEntities)
		Dim sTable As String
		Dim sValue As String

        ' sIDs is cleared first so that every early False return leaves it empty.
        sIDs = ""
		sDBKeyField = gsGetDBValue(oClientInfo, "DBIndexField", "tsEntities", "Entityid=" & lEntityID, "", PublicEnums.wfEnumDataSources.Views)
        sTable = gsGetDBValue(oClientInfo, "DBTableName", "tsEntities", "Entityid=" & lEntityID, "", PublicEnums.wfEnumDataSources.Views)

        ' Without both the table name and the key field, no query can be built, so the check ends
        ' here.
        If sTable = "" Or sDBKeyField = "" Then Return False

        ' Each distinct LineNumber is one group of fields; a record counts as a duplicate if it
        ' matches all non-empty fields of any one group.
        oRsFields = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, _
                                "LineNumber", "tsDoubleCheckFields", _
                                "EntityID=" & lEntityID, "LineNumber", "LineNumber")

		Do Until oRsFields.EOF
			sClause = ""
			oRsKeyFields = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, _
																	"FieldName", "tsDoubleCheckFields", _
																	"EntityID=" & lEntityID & " AND LineNumber=" & oRsFields.Item(0).lValue, _
																	"", "FieldName")
            Do Until oRsKeyFields.EOF
                ' Fields whose value is empty are left out of the clause; e.g. for a group Name1,
                ' PostalCode with Name1 "Meyer" and PostalCode "", only Name1 is compared.
                sValue = oDyn.sProp(oRsKeyFields.Item(0).sValue)
                If sValue <> "" Then
                    sClause = gsClauseAnd(sClause, _
                        oRsKeyFields.Item(0).sValue & "=" & gsStr2Sql(sValue))
                End If
                oRsKeyFields.MoveNext()
            Loop
            oRsKeyFields.Close()

            ' A group whose fields are all empty adds no condition and is skipped, so it matches
            ' nothing.
            If sClause <> "" Then
				oRsCheck = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, sDBKeyField, sTable, sClause)
				Do Until oRsCheck.EOF
					lID = oRsCheck.Item(0).lValue
					If sIDs = "" Then
						sIDs = CStr(lID)
					ElseIf StringFunctions.InStr(-1, ";" & sIDs & ";", ";" & CStr(lID) & ";") = 0 Then
						sIDs = sIDs & ";" & CStr(lID)
					End If
					oRsCheck.MoveNext()
				Loop
				oRsCheck.Close()
			End If
			oRsFields.MoveNext()
		Loop
		oRsFields.Close()

        ' True when at least one record matched, which includes the record itself if it is already
        ' stored.
        If sIDs <> "" Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Combines two double addresses into the target address
    ''' </summary>
    Public Shared Function gbCombineAddresses(ByVal oClientinfo As ClientInfo, _
                                ByVal lTargetAddressID As Integer, _
                                ByVal lSubAddressID As Integer) As Boolean
		Dim sStmt As String, sSet As String, sClause As String
        Dim sKeyFields() As String
		Dim oRs As Recordset, oRs2 As Recordset
		Dim lJournalID As Integer
		Dim i As Integer
		Dim oField As Field

		' Zero or identical IDs are rejected before the transaction starts.
		If lTargetAddressID = 0 Or lSubAddressID = 0 Then
			Return False
		End If
		If lTargetAddressID = lSubAddressID Then
			Return False
		End If

		' Each row names a table, its address reference column (FieldName), an optional
		' DefaultClause, and optional CheckKeyFields. The recordset is opened before the
		' transaction, so every exit path closes it.
		oRs = DataMethods.grsGetDBRecordset(oClientinfo, "*", "tsAddressCombine", "", "", "TableName", PublicEnums.wfEnumDataSources.Views)

        If Not oClientinfo.oDataConn.gbBeginTrans(oClientinfo) Then
            oRs.Close()
            Return False
        End If

		' The target is checked inside the transaction, because the sub's references are about to
		' be pointed at it.
		If DataMethods.gbDBExists(oClientinfo, "AddressID", "tdAddresses", "AddressID=" & lTargetAddressID) = False Then
			oRs.Close()
			oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
			Return False
		End If

		Do Until oRs.EOF
			sSet = ""
			sClause = oRs.Item("DefaultClause").sValue

			' When key fields are given, sub rows that would collide with an existing target row
			' on those keys are deleted first, so the following update cannot create two rows with
			' the same keys for the target.
			If oRs.Item("CheckKeyFields").sValue <> "" Then
				sKeyFields = Split(oRs.Item("CheckKeyFields").sValue, ",")
				sClause = gsClauseAnd(sClause, oRs.Item("FieldName").sValue & "=" & lSubAddressID)
				sClause = sClause & " AND EXISTS " & _
								"(SELECT * FROM " & oRs.Item("TableName").sValue & " t2 " & _
								" WHERE t2." & oRs.Item("FieldName").sValue & "=" & lTargetAddressID
				If oRs.Item("DefaultClause").sValue <> "" Then
					sClause = sClause & " AND " & oRs.Item("DefaultClause").sValue
				End If
				For i = 0 To UBound(sKeyFields)
					' The outer table is not aliased, so each key field of t2 is matched against
					' the table referenced by its full name.
					sClause = sClause & " AND t2." & sKeyFields(i) & "=" & oRs.Item("TableName").sValue & "." & sKeyFields(i)
				Next
				sClause = sClause & ")"
				Try
                    DataMethods2.glDBDelete(oClientinfo, oRs.Item("TableName").sValue, sClause)
                Catch
                    oRs.Close()
                    oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
                    Return False
                End Try
            End If
            ' All rows that still point to the sub address are then repointed to the target.
            sSet = oRs.Item("FieldName").sValue & "=" & lTargetAddressID
            sClause = oRs.Item("DefaultClause").sValue
            sClause = gsClauseAnd(sClause, oRs.Item("FieldName").sValue & "=" & lSubAddressID)
            Try
                DataMethods2.glDBUpdate(oClientinfo, oRs.Item("TableName").sValue, sSet, sClause)
            Catch
                oRs.Close()
                oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
                Return False
            End Try
            oRs.MoveNext()
        Loop

        oRs.Close()

        '----------------- Ergänzung Attribute 
		oRs = DataMethods.grsGetDBRecordset(oClientinfo, "*", "tdAttributeValues", "EntityID=1000 AND RecordID=" & lTargetAddressID)
		' If the target has no attribute row, the sub's row is simply reassigned to the target.
		If oRs.EOF Then
			oRs.Close()
			'Falls noch keine Attribute bestehen
			Try
				DataMethods2.glDBUpdate(oClientinfo, "tdAttributeValues", _
												"RecordID=" & lTargetAddressID, _
												"EntityID=1000 AND RecordID=" & lSubAddressID)
			Catch
				oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
				Return False
			End Try
        Else
            oRs.Close()
            oRs = DataMethods.grsGetDBRecordset(oClientinfo, "*", "tdAttributeValues", _
                                                "EntityID=1000 AND RecordID=" & lSubAddressID)
            If Not oRs.EOF Then
                For Each oField In oRs.Fields
                    ' Only columns starting with attr_ are copied, and only into target columns
                    ' that are NULL, so the target's own values take precedence.
                    If LCase(Left(oField.Name, 5)) = "attr_" Then
                        sStmt = "UPDATE tdAttributeValues  " & _
                                   "SET " & oField.Name & " = av2." & oField.Name & " " & _
                                   "FROM tdAttributeValues, tdAttributeValues av2 " & _
                                   "WHERE av2.EntityID=1000 AND av2.RecordID=" & lSubAddressID & "" & _
                                   "   AND tdAttributeValues.EntityID=1000 " & _
                                   "   AND tdAttributeValues.RecordID=" & lTargetAddressID & "" & _
                                   "   AND tdAttributeValues." & oField.Name & " IS NULL "
                        Try
                            DataMethods2.glDBExecute(oClientinfo, sStmt)
                        Catch
                            oRs.Close()
                            oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
                            Return False
                        End Try
                    End If
                Next
            End If
            oRs.Close()
            ' The sub's attribute row is removed once its values are merged.
            Try
                DataMethods2.glDBDelete(oClientinfo, "tdAttributeValues", "EntityID=1000 AND RecordID=" & lSubAddressID)
            Catch
                oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
                Return False
            End Try
        End If
        '------------------

        '---- Journal 
		oRs = DataMethods.grsGetDBRecordset(oClientinfo, "AddressID,AddressNumber,Matchcode", _
													"tdAddresses", "AddressID=" & lTargetAddressID)
		oRs2 = DataMethods.grsGetDBRecordset(oClientinfo, "AddressID,AddressNumber,Matchcode", _
													"tdAddresses", "AddressID=" & lSubAddressID)

        ' The journal is written before the sub address is deleted, while its number and matchcode
        ' can still be read; an address not found is logged as 0 with NULL number and matchcode.
        lJournalID = RecordID.glGetNextRecordID(oClientinfo, "tdDoubleAddressCombineJournal")
        sStmt = "INSERT INTO tdDoubleAddressCombineJournal( " & _
                    " JournalID, UserName, CombineDate, TargetAddressID, " & _
                    " TargetAddressNumber, TargetAddressMatchcode, " & _
                    " SubAddressID, SubAddressNumber, SubAddressMatchcode )" & _
                    "VALUES( " & lJournalID & "," & _
                         gsStr2Sql(oClientinfo.oClientProperties.sCurrentUser) & "," & _
                         gsDate2Sql(Date.Today) & ","
		If oRs.EOF Then
			sStmt = sStmt & "0,NULL,NULL,"
		Else
			sStmt = sStmt & oRs.Item(0).lValue & "," & gsStr2Sql(oRs.Item(1).sValue) & "," & gsStr2Sql(oRs.Item(2).sValue) & ","
		End If
		If oRs2.EOF Then
			sStmt = sStmt & "0,NULL,NULL)"
		Else
			sStmt = sStmt & oRs2.Item(0).lValue & "," & gsStr2Sql(oRs2.Item(1).sValue) & "," & gsStr2Sql(oRs2.Item(2).sValue) & ")"
		End If
		oRs.Close()
		oRs2.Close()
		Try
			DataMethods2.glDBExecute(oClientinfo, sStmt)
		Catch
			oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
			Return False
		End Try

		'Zuletzt den Adressstamm bereinigen
		Try
			' The address record is removed last, after all references to it have been moved and
			' the journal entry exists.
			DataMethods2.glDBDelete(oClientinfo, "tdAddresses", "AddressID=" & lSubAddressID)
		Catch
			oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
			Return False
		End Try

        ' If the commit reports failure, a rollback is attempted and the merge is reported as
        ' failed.
        If Not oClientinfo.oDataConn.gbCommitTrans(oClientinfo) Then
            oClientinfo.oDataConn.gbRollbackTrans(oClientinfo)
            Return False
        End If
		Return True
	End Function

End Class
