Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.Main

    ''' <summary>The users of the program (tsUsers: UserInitials, UserDesc, UserName).</summary>
    Public Module User

        ''' <summary>The user's description (full name); the user name when it has none, the initials when the user is unknown.</summary>
        Public Function gsGetUserDesc(ByVal oClientInfo As ClientInfo, Optional ByVal sUserInitials As String = "") As String
            If sUserInitials = "" Then sUserInitials = oClientInfo.oClientProperties.sCurrentUser
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo,
                "SELECT UserDesc, UserName FROM tsUsers WHERE UserInitials=@p0",
                wfEnumDataSources.wfServerTableData, sUserInitials)
            Dim sDesc As String = sUserInitials
            If Not rs.EOF Then
                sDesc = rs.Fields("UserDesc").sValue
                If sDesc = "" Then sDesc = rs.Fields("UserName").sValue
                If sDesc = "" Then sDesc = sUserInitials
            End If
            rs.Close()
            Return sDesc
        End Function

        ''' <summary>The descriptions of one or more users, the initials separated by ";" or ",", joined with ", ".</summary>
        Public Function gsGetUsersDesc(ByVal oClientInfo As ClientInfo, ByVal sUserInitials As String) As String
            Dim sResult As String = ""
            For Each sUser As String In If(sUserInitials, "").Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                If sResult <> "" Then sResult &= ", "
                sResult &= gsGetUserDesc(oClientInfo, sUser.Trim())
            Next
            Return sResult
        End Function


        ''' <summary>Sets the language the client works in (texts are translated into it from then on).</summary>
        Public Function gbSetUserLanguage(ByVal oClientInfo As ClientInfo, ByVal sAppName As String, ByVal sLanguage As String) As Boolean
            If oClientInfo Is Nothing OrElse String.IsNullOrEmpty(sLanguage) Then Return False
            oClientInfo.oClientProperties.sCurrentLanguage = sLanguage
            Return True
        End Function

    End Module

End Namespace
