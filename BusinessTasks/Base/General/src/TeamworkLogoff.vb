' When a client logs off, it looks up that client's stored session and resolves the user behind
' it. The employee's configured logoff state and location are then written into the attendance
' fields of tdAttends. Zero values leave the fields unchanged.
Imports dorrador.Sys.Data
Public Class TeamworkLogoff
	Implements IClientLogoff

	Public Sub OnLogoff(oClientInfo As ClientInfo, sClientID As String, bAutoLogoff As Boolean) Implements IClientLogoff.OnLogoff
		Dim lEmpID As Integer
		Dim lState As Integer
		Dim lPosition As Integer
		Dim sClause As String
		Dim rsClient As Recordset
		Dim sUser As String

		rsClient = DataMethods.grsGetDBRecordset(oClientInfo, "ClientInfo,CMSUsed", "tsClients", "ClientID=" & DataTools.gsStr2Sql(sClientID), "", "", wfEnumDataSources.wfServerTableData)
		' Stops for an unknown ClientID, and for clients flagged CMSUsed.
		If rsClient.EOF Then Exit Sub
		If rsClient.Item("CMSUsed").bValue Then Exit Sub

		' The user comes from the logged-off client's stored ClientInfo string, not from
		' oClientInfo, which belongs to the caller.
		sUser = ClientInfoMethods.gsGetCurrentUser(rsClient.Item("ClientInfo").sValue)
		If sUser = "" Then Exit Sub
		lEmpID = DataMethods.glGetDBValue(oClientInfo, "EmployeeID", "tdEmployees", "UserAccount=" & DataTools.gsStr2Sql(sUser), 0, wfEnumDataSources.wfClientTableData)
		' No matching employee account means no attendance change.
		If lEmpID = 0 Then Exit Sub
		sClause = "EmployeeID=" & lEmpID
		lState = DataMethods.glGetDBValue(oClientInfo, "LogoffState", "tdAttends", sClause, 0, wfEnumDataSources.wfClientTableData)
		' A LogoffState or LogoffLocation of 0 (also the default for a missing row) leaves the
		' current value in place.
		If lState <> 0 Then
			DataMethods2.glDBUpdate(oClientInfo, "tdAttends", "AttendState=" & lState, sClause)
		End If
		lPosition = DataMethods.glGetDBValue(oClientInfo, "LogoffLocation", "tdAttends", sClause, 0, wfEnumDataSources.wfClientTableData)
		If lPosition <> 0 Then
			DataMethods2.glDBUpdate(oClientInfo, "tdAttends", "AttendLocation=" & lPosition, sClause)
		End If

	End Sub
End Class
