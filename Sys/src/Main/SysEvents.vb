Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.Main

    ''' <summary>A handler of system events (registered in tsSysEvents).</summary>
    Public Interface ISysEvents
        Sub OnBefore(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bCancel As Boolean, ByRef sMsg As String)
        Sub OnAfter(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef bError As Boolean, ByRef sMsg As String)
        Sub OnInfo(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByRef sMsg As String)
    End Interface

    ''' <summary>A handler of system events that also gets the event's object (a DynamicObject, Collection, order ...).</summary>
    Public Interface ISysEvents2
        Sub OnBefore(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bCancel As Boolean, ByRef sMsg As String)
        Sub OnAfter(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bError As Boolean, ByRef sMsg As String)
        Sub OnInfo(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef sMsg As String)
    End Interface

    ''' <summary>
    ''' The event dispatcher. Handlers are registered in the system database's table
    ''' tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active, EventKind): a row names the
    ''' publisher and event it listens to ('*' = any) and the class to create (Sys.Tools.BasicFunctions.CreateObject);
    ''' EventKind 0 runs it for the before- and the after-event, 1 for the before-event only, 2 for the after-event only.
    ''' Handlers run in SortOrder; a class implementing ISysEvents2 gets the event's object, one implementing
    ''' ISysEvents does not. A before-event is refused (False) when a handler sets bCancel, an after-event fails
    ''' when one sets bError; sMsg carries the handlers' messages. Register a handler from a part's seed script:
    ''' INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active)
    ''' VALUES (&lt;part number * 100 + n&gt;, 'System', 'Login', 'dorrador.BusinessTasks.Base.General', 'dorrador.BusinessTasks.Base.General.TeamworkLogin', 10, -1)
    ''' The framework raises System/Login (before and after ClientLogin.gbInitLogin registers a client) and
    ''' System/Logoff (before ClientLogin.gbLogoff; IClientLogoff handlers of that row run then too).
    ''' </summary>
    Public Module SysEvents

        Private Enum EventKind
            Before
            After
        End Enum

        Public Function gbRaiseBeforeEventObject(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, Optional ByVal sParams As String = "", Optional ByVal oParam As Object = Nothing, Optional ByRef sMsg As String = "") As Boolean
            Return mbRaise(EventKind.Before, oClientInfo, sPublisher, sEventName, sParams, oParam, sMsg)
        End Function

        Public Function gbRaiseAfterEventObject(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, Optional ByVal sParams As String = "", Optional ByVal oParam As Object = Nothing, Optional ByRef sMsg As String = "") As Boolean
            Return mbRaise(EventKind.After, oClientInfo, sPublisher, sEventName, sParams, oParam, sMsg)
        End Function

        ''' <summary>The handler objects registered for a publisher and event, in their order.</summary>
        Friend Function gcolGetEventHandlers(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, Optional ByVal lEventKind As Integer = 0) As List(Of Object)
            Dim colHandlers As New List(Of Object)
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo,
                "SELECT AssemblyName, ClassName FROM tsSysEvents WHERE (Publisher=@p0 OR Publisher='*') AND (EventName=@p1 OR EventName='*') AND Active<>0 AND (EventKind IS NULL OR EventKind=0 OR EventKind=@p2) ORDER BY SortOrder, EventID",
                Sys.Data.PublicEnums.glDataSourceSystem, If(sPublisher, ""), If(sEventName, ""), lEventKind)
            Do While Not rs.EOF
                Dim oHandler As Object = Sys.Tools.BasicFunctions.CreateObject(rs("AssemblyName").sValue, rs("ClassName").sValue)
                If oHandler IsNot Nothing Then colHandlers.Add(oHandler)
                rs.MoveNext()
            Loop
            Return colHandlers
        End Function

        Private Function mbRaise(ByVal nKind As EventKind, ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef sMsg As String) As Boolean
            Dim bResult As Boolean = True
            If sParams Is Nothing Then sParams = ""
            For Each oHandler As Object In gcolGetEventHandlers(oClientInfo, sPublisher, sEventName, If(nKind = EventKind.Before, 1, 2))
                Dim bFlag As Boolean = False
                Dim sHandlerMsg As String = ""
                Try
                    If TypeOf oHandler Is ISysEvents2 Then
                        Dim oEvents As ISysEvents2 = CType(oHandler, ISysEvents2)
                        Select Case nKind
                            Case EventKind.Before : oEvents.OnBefore(oClientInfo, sPublisher, sEventName, sParams, oParam, bFlag, sHandlerMsg)
                            Case EventKind.After : oEvents.OnAfter(oClientInfo, sPublisher, sEventName, sParams, oParam, bFlag, sHandlerMsg)
                                                    End Select
                    ElseIf TypeOf oHandler Is ISysEvents Then
                        Dim oEvents As ISysEvents = CType(oHandler, ISysEvents)
                        Select Case nKind
                            Case EventKind.Before : oEvents.OnBefore(oClientInfo, sPublisher, sEventName, sParams, bFlag, sHandlerMsg)
                            Case EventKind.After : oEvents.OnAfter(oClientInfo, sPublisher, sEventName, sParams, bFlag, sHandlerMsg)
                                                    End Select
                    Else
                        Continue For
                    End If
                Catch ex As Exception
                    bFlag = True
                    sHandlerMsg = ex.Message
                    oClientInfo.LogSysEvent("Event " & sPublisher & "/" & sEventName & " failed in " & oHandler.GetType().FullName & ": " & ex.ToString())
                End Try
                If sHandlerMsg IsNot Nothing AndAlso sHandlerMsg <> "" Then
                    sMsg = If(sMsg Is Nothing OrElse sMsg = "", sHandlerMsg, sMsg & vbCrLf & sHandlerMsg)
                End If
                If bFlag Then
                    bResult = False
                    If nKind = EventKind.Before Then Exit For
                End If
            Next
            Return bResult
        End Function

    End Module

End Namespace
