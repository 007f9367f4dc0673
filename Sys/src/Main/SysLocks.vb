Imports dorrador.Sys.Data

Namespace Main

    ''' <summary>
    ''' Named locks across sessions, kept in the system table tsSysLocks (LockName, LockKey). A lock
    ''' belongs to the session that set it; that session may set it again.
    ''' </summary>
    Public Module SysLocks

        ''' <summary>
        ''' Sets the lock sLockName/sKey. Returns False with sMessage naming the holder when another
        ''' session holds it.
        ''' </summary>
        Public Function gbSetSysLock(ByVal oClientInfo As ClientInfo, ByVal nLockType As wfEnumSysLockTypes, _
                ByVal sLockName As String, ByVal sKey As String, ByRef sMessage As String) As Boolean
            Dim rs As Recordset
            Dim sOwner As String = msLockOwner(oClientInfo)

            rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT OwnerID, UserName FROM tsSysLocks WHERE LockName=@p0 AND LockKey=@p1", glDataSourceSystem, sLockName, sKey)
            If Not rs.EOF Then
                If rs("OwnerID").sValue = sOwner Then Return True
                sMessage = Dictionary.gsTranslate(oClientInfo, "Der Datensatz ist gesperrt durch Benutzer") & " " & rs("UserName").sValue
                Return False
            End If

            DataParams.glParamExecute(oClientInfo, "INSERT INTO tsSysLocks(LockName, LockKey, LockType, OwnerID, UserName, LockDate) VALUES(@p0, @p1, @p2, @p3, @p4, @p5)", glDataSourceSystem, _
                sLockName, sKey, CInt(nLockType), sOwner, oClientInfo.oClientProperties.sCurrentUser, Date.Now)
            Return True
        End Function

        ''' <summary>Releases the lock if this session holds it; another session's lock stays.</summary>
        Public Sub gReleaseSysLock(ByVal oClientInfo As ClientInfo, ByVal sLockName As String, ByVal sKey As String)
            DataParams.glParamExecute(oClientInfo, "DELETE FROM tsSysLocks WHERE LockName=@p0 AND LockKey=@p1 AND OwnerID=@p2", glDataSourceSystem, sLockName, sKey, msLockOwner(oClientInfo))
        End Sub

        Private Function msLockOwner(ByVal oClientInfo As ClientInfo) As String
            Return oClientInfo.sClientID
        End Function

    End Module

End Namespace
