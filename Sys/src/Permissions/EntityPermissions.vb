Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.Permissions

    ''' <summary>Record permissions per entity (tsEntityPermissions: records of an entity a user may not see).</summary>
    Public Module EntityPermissions

        ''' <summary>
        ''' WHERE clause that leaves out the records of sEntity denied to the current user, written with
        ''' the entity's full table name (tsEntities.DBTableName/DBIndexField), "" if nothing is denied.
        ''' </summary>
        Public Function gsGetEntityPermissionClause(ByVal oClientInfo As ClientInfo, ByVal sEntity As String, Optional ByVal sUserName As String = "") As String
            If sUserName = "" Then sUserName = oClientInfo.oClientProperties.sCurrentUser
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT DBTableName, DBIndexField FROM tsEntities WHERE EntityName=@p0", glDataSourceSystem, sEntity)
            If rs.EOF Then Return ""
            Dim sTable As String = rs.Fields("DBTableName").sValue
            Dim sKey As String = rs.Fields("DBIndexField").sValue
            If sTable = "" OrElse sKey = "" Then Return ""

            Dim sIDs As String = ""
            rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT RecordID FROM tsEntityPermissions WHERE EntityName=@p0 AND UserName=@p1 ORDER BY RecordID", glDataSourceSystem, sEntity, sUserName)
            While Not rs.EOF
                sIDs &= If(sIDs = "", "", ",") & rs.Fields("RecordID").lValue
                rs.MoveNext()
            End While
            If sIDs = "" Then Return ""
            Return sTable & "." & sKey & " NOT IN (" & sIDs & ")"
        End Function

    End Module

End Namespace
