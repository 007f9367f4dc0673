' On a login event, OnBefore copies the employee's configured login state and location into the
' current attendance fields of tdAttends. The employee is found through the current user account.
' OnAfter and OnInfo do nothing.
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Public Class TeamworkLogin
	Implements ISysEvents

	Public Sub OnAfter(oClientInfo As ClientInfo, sPublisher As String, sEventName As String, sParams As String, ByRef bError As Boolean, ByRef sMsg As String) Implements ISysEvents.OnAfter

	End Sub

	Public Sub OnBefore(oClientInfo As ClientInfo, sPublisher As String, sEventName As String, sParams As String, ByRef bCancel As Boolean, ByRef sMsg As String) Implements ISysEvents.OnBefore
		Dim lEmpID As Integer
		Dim lState As Integer
		Dim lPosition As Integer
		Dim sClause As String


		lEmpID = DataMethods.glGetDBValue(oClientInfo, "EmployeeID", "tdEmployees", "UserAccount=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), 0, wfEnumDataSources.wfClientTableData)
		' Users with no tdEmployees row, where the lookup returns its default 0, are left
		' untouched.
		If lEmpID = 0 Then Exit Sub
		sClause = "EmployeeID=" & lEmpID
		lState = DataMethods.glGetDBValue(oClientInfo, "LoginState", "tdAttends", sClause, 0, wfEnumDataSources.wfClientTableData)
		' A LoginState of 0, which is also the default when no tdAttends row exists, leaves
		' AttendState unchanged.
		If lState <> 0 Then
			DataMethods2.glDBUpdate(oClientInfo, "tdAttends", "AttendState=" & lState, sClause)
		End If
		lPosition = DataMethods.glGetDBValue(oClientInfo, "LoginLocation", "tdAttends", sClause, 0, wfEnumDataSources.wfClientTableData)
		' Likewise, a LoginLocation of 0 keeps the current AttendLocation.
		If lPosition <> 0 Then
			DataMethods2.glDBUpdate(oClientInfo, "tdAttends", "AttendLocation=" & lPosition, sClause)
		End If
	End Sub

	Public Sub OnInfo(oClientInfo As ClientInfo, sPublisher As String, sEventName As String, sParams As String, ByRef sMsg As String) Implements ISysEvents.OnInfo

	End Sub

End Class
