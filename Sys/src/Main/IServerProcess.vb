Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Namespace Global.dorrador.Sys.Main

    ''' <summary>
    ''' A server process run by the server-process page: open (with the posted params), item list
    ''' (";"-separated IDs), then per batch bOpenBatch, bProcessItem for each item of the batch and
    ''' bCloseBatch (one oParams object per batch), finally close (bCancel after an error).
    ''' </summary>
    Public Interface IServerProcess
        Function bOpenServerProcess(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As Boolean
        Function bGetItemList(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByRef sItemList As String) As Boolean
        Function bOpenBatch(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal oParams As DynamicObject) As Boolean
        Function bProcessItem(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal oParams As DynamicObject, ByVal sItemID As String) As Boolean
        Function bCloseBatch(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal oParams As DynamicObject) As Boolean
        Function bCloseServerProcess(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal bCancel As Boolean) As Boolean
    End Interface

End Namespace
