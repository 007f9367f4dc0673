Namespace Global.dorrador.Sys.Data

    ''' <summary>
    ''' Values kept on the server for one client (its ClientInfo) by name: report parameters, current print form,
    ''' transfer state and the like. A class (New ClientValues is written) with Shared members; the module
    ''' ClientValueFunctions promotes the same names into dorrador.Sys.Data.
    ''' </summary>
    Public Class ClientValues

        ''' <summary>
        ''' Puts vntValue under sName in the client's oClientValues. Assigning through the indexer
        ''' replaces a value already stored under the same name instead of failing. Nothing can be
        ''' stored like any other value.
        ''' </summary>
        Public Shared Function gbSetClientValue(ByVal oClientInfo As ClientInfo, ByVal sName As String, ByVal vntValue As Object) As Boolean
            ' Every member of this class locks the same collection object, so concurrent requests
            ' of one client cannot read or write it halfway through a change.
            SyncLock oClientInfo.oClientValues
                oClientInfo.oClientValues(sName) = vntValue
            End SyncLock
            ' No path reports False; the Boolean only matches the other g-b members.
            Return True
        End Function

        Public Shared Function gvntGetClientValue(ByVal oClientInfo As ClientInfo, ByVal sName As String, Optional ByVal vntDefault As Object = Nothing) As Object
            Dim vntValue As Object = Nothing
            SyncLock oClientInfo.oClientValues
                ' A Return inside SyncLock still releases the lock. Only a missing name falls
                ' through to vntDefault; a name stored with Nothing returns Nothing.
                If oClientInfo.oClientValues.TryGetValue(sName, vntValue) Then Return vntValue
            End SyncLock
            Return vntDefault
        End Function

        Public Shared Function gsGetClientValue(ByVal oClientInfo As ClientInfo, ByVal sName As String, Optional ByVal sDefault As String = "") As String
            ' The default travels through gvntGetClientValue, so a missing name gives
            ' gsCStr(sDefault) and a stored non-text value is converted by the same gsCStr.
            Return Tools.DataTypeFunctions.gsCStr(gvntGetClientValue(oClientInfo, sName, sDefault))
        End Function

        Public Shared Function glGetClientValue(ByVal oClientInfo As ClientInfo, ByVal sName As String, Optional ByVal lDefault As Integer = 0) As Integer
            ' As gsGetClientValue, but converted with glCInt. A missing name gives lDefault.
            Return Tools.DataTypeFunctions.glCInt(gvntGetClientValue(oClientInfo, sName, lDefault))
        End Function

        Public Shared Function gbClearClientValue(ByVal oClientInfo As ClientInfo, ByVal sName As String) As Boolean
            SyncLock oClientInfo.oClientValues
                ' Remove gives False when sName was not stored, so the result tells whether
                ' anything was cleared.
                Return oClientInfo.oClientValues.Remove(sName)
            End SyncLock
        End Function

    End Class

    ''' <summary>The members of ClientValues, promoted into the namespace dorrador.Sys.Data.</summary>
    Public Module ClientValueFunctions

        ''' <summary>
        ''' Each module member passes every argument unchanged to ClientValues, so the locking and
        ''' defaults stay in one place.
        ''' </summary>
        Public Function gbSetClientValue(ByVal oClientInfo As ClientInfo, ByVal sName As String, ByVal vntValue As Object) As Boolean
            Return ClientValues.gbSetClientValue(oClientInfo, sName, vntValue)
        End Function

        Public Function gvntGetClientValue(ByVal oClientInfo As ClientInfo, ByVal sName As String, Optional ByVal vntDefault As Object = Nothing) As Object
            Return ClientValues.gvntGetClientValue(oClientInfo, sName, vntDefault)
        End Function

        Public Function gsGetClientValue(ByVal oClientInfo As ClientInfo, ByVal sName As String, Optional ByVal sDefault As String = "") As String
            Return ClientValues.gsGetClientValue(oClientInfo, sName, sDefault)
        End Function

        Public Function glGetClientValue(ByVal oClientInfo As ClientInfo, ByVal sName As String, Optional ByVal lDefault As Integer = 0) As Integer
            Return ClientValues.glGetClientValue(oClientInfo, sName, lDefault)
        End Function

        Public Function gbClearClientValue(ByVal oClientInfo As ClientInfo, ByVal sName As String) As Boolean
            Return ClientValues.gbClearClientValue(oClientInfo, sName)
        End Function

    End Module

End Namespace
