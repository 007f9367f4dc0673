Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.Permissions

    Public Class Permissions
        ''' <summary>
        ''' Permission levels of item approvals; a smaller number grants more. A grant of level n
        ''' allows every request of level n or above.
        ''' </summary>
        Public Enum wfEnumPermissions
            eAll = 1
            etsResponsible = 1
            eWrite = 2
            etsExecutor = 2
            Read = 3
            eShow = 3
        End Enum
    End Class

    ''' <summary>
    ''' Approvals of single items (tsSecItemApprovals: EntityID, ItemID, UserName, UserType 0 = user,
    ''' -1 = user group, Permission). An item without approvals is open to everyone.
    ''' </summary>
    Public Class ItemApprovals

        Public Shared Function gbCheckItemPermission(ByVal oClientInfo As ClientInfo, ByVal lEntityID As Integer, ByVal lItemID As Integer,
                                                     ByVal ePermission As Permissions.wfEnumPermissions,
                                                     Optional ByVal sUserName As String = "", Optional ByVal lUserType As Integer = 0) As Boolean
            If sUserName = "" Then sUserName = oClientInfo.oClientProperties.sCurrentUser
            Dim vCount As Object = DataParams.gvntGetParamValue(oClientInfo,
                "SELECT COUNT(*) FROM tsSecItemApprovals WHERE EntityID=@p0 AND ItemID=@p1",
                wfEnumDataSources.wfClientTableData, 0, lEntityID, lItemID)
            If CInt(vCount) = 0 Then Return True
            Dim sSQL As String = "SELECT COUNT(*) FROM tsSecItemApprovals WHERE EntityID=@p0 AND ItemID=@p1 AND Permission<=@p2 AND (" &
                "(UserType=0 AND UserName=@p3) OR UserName='*' OR (UserType=-1 AND UserName IN " &
                "(SELECT UserGroup FROM tsUserGroupMembers WHERE MemberType=0 AND MemberName=@p3)))"
            If lUserType = -1 Then
                ' The permission of a user group itself.
                sSQL = "SELECT COUNT(*) FROM tsSecItemApprovals WHERE EntityID=@p0 AND ItemID=@p1 AND Permission<=@p2 AND (UserName='*' OR (UserType=-1 AND UserName=@p3))"
            End If
            vCount = DataParams.gvntGetParamValue(oClientInfo, sSQL, wfEnumDataSources.wfClientTableData, 0,
                                                  lEntityID, lItemID, CInt(ePermission), sUserName)
            Return CInt(vCount) > 0
        End Function

    End Class

End Namespace
