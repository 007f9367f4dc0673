Imports dorrador.Sys.Data

Namespace Global.dorrador.BusinessTasks.CMS.CMSPermissions

    ''' <summary>
    ''' Permissions of CMS records (contents, sites, site groups, data view rows) for the visitor's
    ''' permission groups: tdCMSPermissions holds, per entity and record, the groups and the rights
    ''' they get. A record without rows there is open to everybody.
    ''' </summary>
    Public Class Permission

        ''' <summary>Rights as bits of tdCMSPermissions.Rights (the code spells read in several ways).</summary>
        Public Enum wfEmumCMSRights
            wfPermView = 1
            wfRightRead = 1
            wfCMSReadPermission = 1
            CMSPermission_Read = 1
            wfPermChange = 2
            wfPermNew = 4
            wfPermDelete = 8
        End Enum

        ''' <summary>
        ''' True when the record is not restricted, or one of sPermittedGroups (separated by , or ;)
        ''' has lRight on it.
        ''' </summary>
        Public Shared Function bCheckPermission(ByVal oClientInfo As ClientInfo, ByVal sEntityName As String, ByVal lRecordID As Integer, ByVal sPermittedGroups As String, ByVal lRight As wfEmumCMSRights) As Boolean
            Dim rs As Recordset
            Dim colGroups As New List(Of String)
            Dim bRestricted As Boolean = False

            For Each sGroup As String In (If(sPermittedGroups, "")).Split(New Char() {","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                colGroups.Add(sGroup.Trim().ToUpperInvariant())
            Next

            rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT PermissionGroup, Rights FROM tdCMSPermissions WHERE EntityName=@p0 AND RecordID=@p1", PublicEnums.wfEnumDataSources.wfSourceDB, sEntityName, lRecordID)
            Do While Not rs.EOF
                bRestricted = True
                If colGroups.Contains(rs("PermissionGroup").sValue.Trim().ToUpperInvariant()) AndAlso (rs("Rights").lValue And CInt(lRight)) <> 0 Then
                    rs.Close()
                    Return True
                End If
                rs.MoveNext()
            Loop
            rs.Close()
            Return Not bRestricted
        End Function

    End Class

End Namespace
