Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.Document

    ''' <summary>
    ''' Permissions on private documents: rows of tsSecItemApprovals with entity 6000 (documents),
    ''' UserType 0 for a user and -1 for a user group.
    ''' </summary>
    Public Class DocPermissions

        Public Const glDocumentEntityID As Integer = 6000

        ''' <summary>Grants the current user nPermission on the document (once).</summary>
        Public Shared Function gbAddDocPermission(ByVal oClientInfo As ClientInfo, ByVal lDocumentID As Integer, ByVal nPermission As Integer) As Boolean
            Dim sUser As String = oClientInfo.oClientProperties.sCurrentUser
            Dim lCount As Integer = Tools.DataTypeFunctions.glCInt(DataParams.gvntGetParamValue(oClientInfo, "SELECT COUNT(*) FROM tsSecItemApprovals WHERE EntityID=@p0 AND ItemID=@p1 AND UserName=@p2 AND UserType=0 AND Permission=@p3", PublicEnums.wfEnumDataSources.wfDataSourceDefault, 0, glDocumentEntityID, lDocumentID, sUser, nPermission))
            If lCount > 0 Then Return True
            Return DataParams.glParamExecute(oClientInfo, "INSERT INTO tsSecItemApprovals (EntityID, ItemID, UserName, UserType, Permission) VALUES (@p0, @p1, @p2, 0, @p3)", PublicEnums.wfEnumDataSources.wfDataSourceDefault, glDocumentEntityID, lDocumentID, sUser, nPermission) > 0
        End Function

        ''' <summary>
        ''' True if the document is not restricted (no approval rows) or the current user, or one of
        ''' the user's groups, has an approval row for it.
        ''' </summary>
        Public Shared Function gbHasDocPermission(ByVal oClientInfo As ClientInfo, ByVal lDocumentID As Integer) As Boolean
            Dim sUser As String = oClientInfo.oClientProperties.sCurrentUser
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT UserName, UserType FROM tsSecItemApprovals WHERE EntityID=@p0 AND ItemID=@p1", PublicEnums.wfEnumDataSources.wfDataSourceDefault, glDocumentEntityID, lDocumentID)
            If rs.EOF Then Return True
            Dim sGroups As String = ";" & Permissions.PermissionInfos.gsGetUserGroups(oClientInfo, sUser).ToLowerInvariant() & ";"
            Do While Not rs.EOF
                If rs.Fields("UserType").lValue = 0 Then
                    If String.Compare(rs.Fields("UserName").sValue, sUser, True) = 0 Then Return True
                ElseIf sGroups.Contains(";" & rs.Fields("UserName").sValue.ToLowerInvariant() & ";") Then
                    Return True
                End If
                rs.MoveNext()
            Loop
            Return False
        End Function

    End Class

End Namespace
