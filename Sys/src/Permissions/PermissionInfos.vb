Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.Permissions

    ''' <summary>What the permission tables say about a user.</summary>
    Public Module PermissionInfos

        ''' <summary>
        ''' The user groups sUser belongs to, directly or through a group that is itself a member of
        ''' another group (tsUserGroupMembers: MemberType 0 = user, -1 = group), ";"-separated.
        ''' </summary>
        Public Function gsGetUserGroups(ByVal oClientInfo As ClientInfo, ByVal sUser As String) As String
            Dim colGroups As New List(Of String)
            Dim colOpen As New Queue(Of String)
            Dim sMember As String
            Dim nMemberType As Integer = 0
            colOpen.Enqueue(sUser)
            Do While colOpen.Count > 0
                sMember = colOpen.Dequeue()
                Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT UserGroup FROM tsUserGroupMembers WHERE MemberName=@p0 AND MemberType=@p1", PublicEnums.wfEnumDataSources.wfDataSourceDefault, sMember, nMemberType)
                Do While Not rs.EOF
                    Dim sGroup As String = rs.Fields("UserGroup").sValue
                    If Not colGroups.Exists(Function(s) String.Compare(s, sGroup, True) = 0) Then
                        colGroups.Add(sGroup)
                        colOpen.Enqueue(sGroup)
                    End If
                    rs.MoveNext()
                Loop
                nMemberType = -1
            Loop
            Return String.Join(";", colGroups)
        End Function

    End Module

End Namespace
