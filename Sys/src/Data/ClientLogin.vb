Imports dorrador.Sys.Main

Namespace Global.dorrador.Sys.Data

    ''' <summary>Runs when a client logs off (registered in tsSysEvents for System/Logoff).</summary>
    Public Interface IClientLogoff
        Sub OnLogoff(ByVal oClientInfo As ClientInfo, ByVal sClientID As String, ByVal bAutoLogoff As Boolean)
    End Interface

    ''' <summary>Making a ClientInfo from a user's credentials.</summary>
    Public Class ClientInfoMethods

        ''' <summary>
        ''' A ClientInfo for the user whose tsUsers row (system database) has this UserName and this encoded
        ''' password (UserPWD = Sys.Tools.StringFunctions.gsEncryptString(password)); Nothing if there is none or
        ''' the user is inactive. The customer database is the user's AspDatabaseName, else the first of
        ''' tsUserDatabases. The client is not registered yet: see ClientLogin.gbInitLogin.
        ''' </summary>
        Public Shared Function goCreateClientInfo(ByVal sUserName As String, ByVal sEncryptedPassword As String, ByVal sAppName As String) As ClientInfo
            Dim oClientInfo As New ClientInfo
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo,
                "SELECT UserInitials, UserName, UserLanguage, AspDatabaseName FROM tsUsers WHERE UserName=@p0 AND UserPWD=@p1 AND ISNULL(InActive,0)=0",
                PublicEnums.glDataSourceSystem, If(sUserName, ""), If(sEncryptedPassword, ""))
            If rs.EOF Then Return Nothing
            With oClientInfo
                .sAppName = If(sAppName, "")
                .oClientProperties.sCurrentUser = rs("UserInitials").sValue
                .oClientProperties.sCurrentUserName = rs("UserName").sValue
                If rs("UserLanguage").sValue <> "" Then .oClientProperties.sCurrentLanguage = rs("UserLanguage").sValue
                Dim sDatabase As String = rs("AspDatabaseName").sValue
                If sDatabase = "" Then
                    sDatabase = Tools.DataTypeFunctions.gsCStr(DataParams.gvntGetParamValue(oClientInfo,
                        "SELECT TOP 1 DatabaseName FROM tsUserDatabases WHERE UserID=@p0 ORDER BY DatabaseName", PublicEnums.glDataSourceSystem, "", .oClientProperties.sCurrentUser))
                End If
                .oClientProperties.sCurrentDatabase = sDatabase
                .sClientID = Guid.NewGuid().ToString("N")
                .sAppPath = Global.System.AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)
                .sDocPath = Global.System.IO.Path.Combine(.sAppPath, "CustomUpload")
            End With
            Return oClientInfo
        End Function

        ''' <summary>The user (initials) of a client as stored in tsClients.ClientInfo.</summary>
        Public Shared Function gsGetCurrentUser(ByVal sClientInfo As String) As String
            Return ClientInfo.gsGetXmlValue(sClientInfo, "CurrentUser")
        End Function

        ''' <summary>Whether the user (initials) may work in the customer database (tsUserDatabases).</summary>
        Public Shared Function gbUserHasDatabase(ByVal oClientInfo As ClientInfo, ByVal sUserInitials As String, ByVal sDatabase As String) As Boolean
            Return DataParams.grsGetParamRecordset(oClientInfo, "SELECT DatabaseName FROM tsUserDatabases WHERE UserID=@p0 AND DatabaseName=@p1",
                PublicEnums.glDataSourceSystem, sUserInitials, sDatabase).RecordCount > 0
        End Function

    End Class

    ''' <summary>Registering a client when it logs in and removing it when it logs off.</summary>
    Public Class ClientLogin

        Public Const gsEventPublisher As String = "System"

        ''' <summary>
        ''' Registers the client: raises System/Login (before: a handler may refuse the login, its message goes to
        ''' oErrors), writes its row in tsClients, then raises System/Login (after).
        ''' </summary>
        Public Shared Function gbInitLogin(ByVal oClientInfo As ClientInfo) As Boolean
            Dim sMsg As String = ""
            If oClientInfo.sClientID = "" Then oClientInfo.sClientID = Guid.NewGuid().ToString("N")
            If Not SysEvents.gbRaiseBeforeEventObject(oClientInfo, gsEventPublisher, "Login", "", Nothing, sMsg) Then
                oClientInfo.oErrors.bAdd(sMsg)
                Return False
            End If
            DataParams.glParamExecute(oClientInfo,
                "INSERT INTO tsClients (ClientID, UserInitials, UserName, DatabaseName, AppName, ClientInfo, CMSUsed, LoginDate, LastAccess) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 0, @p6, @p6)",
                PublicEnums.glDataSourceSystem, oClientInfo.sClientID, oClientInfo.oClientProperties.sCurrentUser, oClientInfo.oClientProperties.sCurrentUserName,
                oClientInfo.oClientProperties.sCurrentDatabase(False), oClientInfo.sAppName, oClientInfo.gsToXml(), Date.Now)
            sMsg = ""
            If Not SysEvents.gbRaiseAfterEventObject(oClientInfo, gsEventPublisher, "Login", "", Nothing, sMsg) Then oClientInfo.oErrors.bAdd(sMsg)
            oClientInfo.LogSysEvent("Login " & oClientInfo.sClientID)
            Return True
        End Function

        ''' <summary>
        ''' Logs the client off: runs the IClientLogoff handlers registered for System/Logoff (while its tsClients
        ''' row still exists), raises System/Logoff (after), then moves the row to tsClientHistory.
        ''' </summary>
        Public Shared Function gbLogoff(ByVal oClientInfo As ClientInfo, Optional ByVal bAutoLogoff As Boolean = False) As Boolean
            Dim sMsg As String = ""
            If oClientInfo Is Nothing Then Return False
            For Each oHandler As Object In SysEvents.gcolGetEventHandlers(oClientInfo, gsEventPublisher, "Logoff")
                If TypeOf oHandler Is IClientLogoff Then
                    Try
                        CType(oHandler, IClientLogoff).OnLogoff(oClientInfo, oClientInfo.sClientID, bAutoLogoff)
                    Catch ex As Exception
                        oClientInfo.LogSysEvent("Logoff handler " & oHandler.GetType().FullName & " failed: " & ex.ToString())
                    End Try
                End If
            Next
            If Not SysEvents.gbRaiseAfterEventObject(oClientInfo, gsEventPublisher, "Logoff", "", Nothing, sMsg) Then oClientInfo.oErrors.bAdd(sMsg)
            DataParams.glParamExecute(oClientInfo,
                "INSERT INTO tsClientHistory (ClientID, UserName, DatabaseName, AppName, LoginDate, LastAccess, LogoffDate) SELECT ClientID, UserInitials, DatabaseName, AppName, LoginDate, LastAccess, @p1 FROM tsClients WHERE ClientID=@p0",
                PublicEnums.glDataSourceSystem, oClientInfo.sClientID, Date.Now)
            DataParams.glParamExecute(oClientInfo, "DELETE FROM tsClients WHERE ClientID=@p0", PublicEnums.glDataSourceSystem, oClientInfo.sClientID)
            oClientInfo.LogSysEvent("Logoff " & oClientInfo.sClientID)
            Return True
        End Function

    End Class

End Namespace
