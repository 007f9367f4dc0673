Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.Main.Tools

    ''' <summary>Logging a user in (called as Sys.Main.Tools.goLoginUser).</summary>
    Public Module LoginTools

        ''' <summary>
        ''' Logs a user in with the plain password: checks tsUsers, and when sDatabase is given that the user has it
        ''' (tsUserDatabases); sets division and booking date (Date.MinValue = today) and registers the client
        ''' (ClientLogin.gbInitLogin, login events). Nothing when the login is refused.
        ''' </summary>
        Public Function goLoginUser(ByVal sUserName As String, ByVal sPassword As String, Optional ByVal sDatabase As String = "", Optional ByVal sAppName As String = "",
                                    Optional ByVal lDivisionNr As Integer = 0, Optional ByVal dtBookingDate As Date = Nothing, Optional ByVal lPeriod As Integer = 0) As ClientInfo
            Dim oClientInfo As ClientInfo = ClientInfoMethods.goCreateClientInfo(sUserName, Sys.Tools.StringFunctions.gsEncryptString(sPassword), sAppName)
            If oClientInfo Is Nothing Then Return Nothing
            If sDatabase IsNot Nothing AndAlso sDatabase <> "" Then
                If Not ClientInfoMethods.gbUserHasDatabase(oClientInfo, oClientInfo.oClientProperties.sCurrentUser, sDatabase) Then Return Nothing
                oClientInfo.oClientProperties.sCurrentDatabase = sDatabase
            End If
            oClientInfo.oClientProperties.lDivisionNr = lDivisionNr
            oClientInfo.oClientProperties.lCurrentPeriod = lPeriod
            oClientInfo.oClientProperties.dtBookingDate = If(dtBookingDate = Date.MinValue, Date.Today, dtBookingDate)
            If Not ClientLogin.gbInitLogin(oClientInfo) Then Return Nothing
            Return oClientInfo
        End Function

    End Module

End Namespace
