Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.Permissions

    ''' <summary>
    ''' Permissions for tasks of the program (tsTaskPermissions: TaskName, UserName, UserType 0 = user,
    ''' -1 = user group, '*' = everybody). A task is allowed only where a row grants it.
    ''' </summary>
    Public Module TaskPermissions

        ''' <summary>
        ''' Walks every tsTaskPermissions row of the task and returns True at the first match: a '*'
        ''' row, a group row naming one of the current user's groups, or a user row equal to the
        ''' current user ignoring case; no rows or no match gives False.
        ''' </summary>
        Public Function gbCheckTaskPermission(ByVal oClientInfo As ClientInfo, ByVal sTaskName As String) As Boolean
            Dim sUser As String = oClientInfo.oClientProperties.sCurrentUser
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT UserName, UserType FROM tsTaskPermissions WHERE TaskName=@p0", PublicEnums.wfEnumDataSources.wfDataSourceDefault, sTaskName)
            Dim sGroups As String = Nothing
            Do While Not rs.EOF
                Dim sName As String = rs("UserName").sValue
                If sName = "*" Then Return True
                If rs("UserType").lValue = -1 Then
                    ' Groups are fetched at most once, lower-cased and wrapped in ";" so Contains
                    ' matches whole names only: ";sales;admins;" has no ";sale;".
                    If sGroups Is Nothing Then sGroups = ";" & PermissionInfos.gsGetUserGroups(oClientInfo, sUser).ToLowerInvariant() & ";"
                    If sGroups.Contains(";" & sName.ToLowerInvariant() & ";") Then Return True
                ElseIf String.Compare(sName, sUser, True) = 0 Then
                    Return True
                End If
                rs.MoveNext()
            Loop
            Return False
        End Function

    End Module

End Namespace
