Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

''' <summary>
''' Login hook for the system event interface. Only OnBefore has a body, and it never sets
''' bCancel or sMsg, so the login always continues.
''' </summary>
Public Class DemoUserLogin
	Implements ISysEvents

	Public Sub OnBefore(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bCancel As Boolean, ByRef sMsg As String) Implements ISysEvents.OnBefore
		' Any error while reading the client properties is only written to the system event
		' log. It is never raised into the login flow.
		Try
			'-- Checks...
			Dim sNewUserName As String = oClientInfo.oClientProperties.sCurrentUser
			Dim sDatabase As String = oClientInfo.oClientProperties.sCurrentDatabase
		Catch
			' here we do nothing. Be careful that no error messages are shown in the system
			oClientInfo.LogSysEvent(Err.Description)
		End Try
	End Sub

	''' <summary>
	''' provided only for correct enumerating of event order. Nothing is done here.
	''' </summary>
	Public Sub OnAfter(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bError As Boolean, ByRef sMsg As String) Implements ISysEvents.OnAfter
	End Sub

	''' <summary>
	''' provided only for correct enumerating of event order. Nothing is done here.
	''' </summary>
	Public Sub OnInfo(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef sMsg As String) Implements ISysEvents.OnInfo
	End Sub

End Class
