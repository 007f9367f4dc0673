Imports System.Web
Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate

''' <summary>
''' ie50/system/editsave.aspx: saves an edit form. It takes the form's name (EditName), the
''' record ID (RecordID, empty for a new record) and the posted new and original values
''' (XmlNewValues, XmlOrigValues), runs the IBaseUpdate classes registered for the form in
''' tsEditFormUpdates in their order in one transaction (raising the before-event baseeditmain/EditName
''' first and the after-event after the save), and shows the result, the new record
''' ID, whether the form must reload, and the errors.
''' </summary>
Public Class EditSave
    Implements IHttpHandler, System.Web.SessionState.IRequiresSessionState

    ''' <summary>The publisher of the save events (before and after the save; event name = EditName).</summary>
    Public Const gsEventPublisher As String = "baseeditmain"

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal oContext As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim oClientInfo As ClientInfo = PageParams.goGetClientInfo(oContext)
        If oClientInfo Is Nothing Then Return
        Dim oRequest As HttpRequest = oContext.Request
        Dim oUpdate As New BaseUpdateInfo
        ' The posted values are XML, which request validation would refuse.
        oUpdate.sEditName = If(oRequest.Unvalidated("EditName"), "")
        oUpdate.sRecordID = If(oRequest.Unvalidated("RecordID"), "")
        oUpdate.sXmlNewValues = If(oRequest.Unvalidated("XmlNewValues"), "")
        oUpdate.sXmlOrigValues = If(oRequest.Unvalidated("XmlOrigValues"), "")
        If oUpdate.sXmlOrigValues = "" Then oUpdate.sXmlOrigValues = "<DlgParams/>"
        oUpdate.sAppPath = oClientInfo.sAppPath

        Dim bResult As Boolean = gbRunBaseUpdates(oClientInfo, oUpdate)
        Dim oOut As New System.Text.StringBuilder
        oOut.Append("<html><head><title>").Append(HttpUtility.HtmlEncode(oUpdate.sEditName)).Append("</title></head><body>")
        oOut.Append("<div id=""Result"">").Append(If(bResult, "OK", "ERROR")).Append("</div>")
        oOut.Append("<div id=""RecordID"">").Append(HttpUtility.HtmlEncode(If(oUpdate.sNewRecordID <> "", oUpdate.sNewRecordID, oUpdate.sRecordID))).Append("</div>")
        oOut.Append("<div id=""Reload"">").Append(If(oUpdate.bReload, "-1", "0")).Append("</div>")
        oOut.Append("<ul id=""Errors"">")
        For Each oError As ClientErrors.ClientError In oClientInfo.oErrors
            oOut.Append("<li>").Append(HttpUtility.HtmlEncode(oError.sDescription)).Append("</li>")
        Next
        oClientInfo.oErrors.bClear()
        oOut.Append("</ul></body></html>")
        oContext.Response.Write(oOut.ToString())
    End Sub

    ''' <summary>
    ''' Runs the save handlers registered for oUpdate.sEditName in order. A handler that returns
    ''' False (or throws) stops the save and rolls back what the handlers before it wrote.
    ''' </summary>
    Public Shared Function gbRunBaseUpdates(ByVal oClientInfo As ClientInfo, ByVal oUpdate As BaseUpdateInfo) As Boolean
        Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo,
            "SELECT AssemblyName, ClassName FROM tsEditFormUpdates WHERE EditName=@p0 ORDER BY SortIndex",
            wfEnumDataSources.wfServerTableData, oUpdate.sEditName)
        Dim aoHandlers As New List(Of IBaseUpdate)
        Do While Not rs.EOF
            aoHandlers.Add(DirectCast(Sys.Tools.BasicFunctions.CreateObject(rs.Fields("AssemblyName").sValue, rs.Fields("ClassName").sValue), IBaseUpdate))
            rs.MoveNext()
        Loop
        rs.Close()
        ' Event handlers of the form (publisher baseeditmain, event = EditName) count as its registrations too.
        Dim bEvents As Boolean = Sys.Tools.DataTypeFunctions.glCInt(DataParams.gvntGetParamValue(oClientInfo, "SELECT COUNT(*) FROM tsSysEvents WHERE Publisher=@p0 AND EventName=@p1 AND Active<>0", wfEnumDataSources.wfServerTableData, 0, gsEventPublisher, oUpdate.sEditName)) > 0
        If aoHandlers.Count = 0 AndAlso Not bEvents Then
            oClientInfo.oErrors.bAdd(0, Sys.Main.Dictionary.gsTranslate(oClientInfo, "Für dieses Formular ist keine Speicherung eingerichtet:") & " " & oUpdate.sEditName, "editsave")
            Return False
        End If

        If Not oClientInfo.oDataConn.gbBeginTrans(oClientInfo) Then Return False
        Try
            Dim sMsg As String = ""
            If Not Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, gsEventPublisher, oUpdate.sEditName, oUpdate.sXmlNewValues, oUpdate, sMsg) Then
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                oClientInfo.oErrors.bAdd(0, sMsg, "editsave")
                Return False
            End If
            For Each oHandler As IBaseUpdate In aoHandlers
                If Not oHandler.gbBaseUpdate(oClientInfo, oUpdate) Then
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                    Return False
                End If
            Next
        Catch ex As Exception
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            oClientInfo.oErrors.bAdd(0, ex.Message, "editsave")
            Return False
        End Try
        If Not oClientInfo.oDataConn.gbCommitTrans(oClientInfo) Then Return False
        Dim sAfterMsg As String = ""
        If Not Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, gsEventPublisher, oUpdate.sEditName, oUpdate.sXmlNewValues, oUpdate, sAfterMsg) Then oClientInfo.oErrors.bAdd(0, sAfterMsg, "editsave")
        Return True
    End Function

End Class
