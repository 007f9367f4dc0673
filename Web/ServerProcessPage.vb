Imports System.Text
Imports System.Web
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

''' <summary>
''' ie50/system/serverprocess.aspx: runs a server process by class name (?Process=&lt;full class name&gt;,
''' optional Assembly) with the posted Params: open, item list, the items in batches of BatchSize
''' (open batch, each item, close batch), close (cancelled when a step failed). Shows the counts and
''' the errors the process reported.
''' </summary>
Public Class ServerProcessPage
    Implements IHttpHandler, SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal oContext As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim oClientInfo As ClientInfo = PageParams.goGetClientInfo(oContext)
        If oClientInfo Is Nothing Then Return

        Dim sClass As String = If(PageParams.gsParam(oContext, "Process"), "")
        ' The Assembly parameter may be empty; any object that is not an IServerProcess leads to
        ' the 404 below.
        Dim oProcess As IServerProcess = TryCast(BasicFunctions.CreateObject(If(PageParams.gsParam(oContext, "Assembly"), ""), sClass), IServerProcess)
        If oProcess Is Nothing Then
            oContext.Response.StatusCode = 404
            oContext.Response.Write("<html><body>" & HttpUtility.HtmlEncode(Dictionary.gsTranslate(oClientInfo, "Prozess nicht gefunden")) & ": " & HttpUtility.HtmlEncode(sClass) & "</body></html>")
            Return
        End If
        ' Zero or negative values are replaced by 50 in gsRunProcess.
        Dim lBatchSize As Integer = DataTypeFunctions.glCInt(PageParams.gsParam(oContext, "BatchSize"))
        ' Fields ClientValue.<name> give the process its client values (e.g. SalesValues' SalesContractValuesCalcYear).
        Dim colParams As Collections.Specialized.NameValueCollection = PageParams.gcolParams(oContext)
        For Each sName As String In colParams.AllKeys
            ' The 12-character prefix is stripped, so a field "ClientValue.Year" sets client value
            ' "Year"; all of them are set before the process opens.
            If sName IsNot Nothing AndAlso sName.StartsWith("ClientValue.", StringComparison.OrdinalIgnoreCase) Then ClientValues.gbSetClientValue(oClientInfo, sName.Substring(12), colParams(sName))
        Next
        oContext.Response.Write(gsRunProcess(oClientInfo, oProcess, sClass, If(PageParams.gsParam(oContext, "Params"), ""), lBatchSize))
    End Sub

    ''' <summary>Runs the process and returns the result page.</summary>
    Public Shared Function gsRunProcess(ByVal oClientInfo As ClientInfo, ByVal oProcess As IServerProcess, ByVal sClass As String, ByVal sParams As String, ByVal lBatchSize As Integer) As String
        Dim sItemList As String = ""
        Dim colItems As New List(Of String)
        Dim lDone As Integer
        Dim lFailed As Integer
        Dim bOK As Boolean
        Dim sResult As String

        If lBatchSize < 1 Then lBatchSize = 50
        ' The page shows the errors of this run only.
        oClientInfo.oErrors.bClear()
        ' A failed open skips the item list and the items, but the close below still runs.
        bOK = oProcess.bOpenServerProcess(oClientInfo, sParams)
        If bOK Then bOK = oProcess.bGetItemList(oClientInfo, sParams, sItemList)
        If bOK Then
            ' Items are separated by semicolons, trimmed, and empty entries dropped: " a; b;;c "
            ' gives a, b, c.
            For Each sItem As String In If(sItemList, "").Split(";"c)
                If sItem.Trim() <> "" Then colItems.Add(sItem.Trim())
            Next
            ' Batches start at multiples of lBatchSize: 120 items with size 50 give items 0-49,
            ' 50-99 and 100-119.
            For lStart As Integer = 0 To colItems.Count - 1 Step lBatchSize
                Dim oParams As New DynamicObject
                ' A failed batch open or close stops all further batches and marks the run failed;
                ' a failed item is only counted and processing goes on.
                If Not oProcess.bOpenBatch(oClientInfo, sParams, oParams) Then bOK = False : Exit For
                For lIndex As Integer = lStart To Math.Min(lStart + lBatchSize, colItems.Count) - 1
                    ' The same oParams object is handed to bOpenBatch, every item of the batch and
                    ' bCloseBatch, so they can share state; a new one is made for each batch.
                    If oProcess.bProcessItem(oClientInfo, sParams, oParams, colItems(lIndex)) Then
                        lDone += 1
                    Else
                        lFailed += 1
                    End If
                Next
                If Not oProcess.bCloseBatch(oClientInfo, sParams, oParams) Then bOK = False : Exit For
            Next
        End If
        ' The close always runs, told to cancel when a step failed; its result and the earlier bOK
        ' must both be true.
        bOK = oProcess.bCloseServerProcess(oClientInfo, sParams, Not bOK) And bOK

        ' Success needs every step to succeed and no failed item; data-ok carries the same outcome
        ' as 1 or 0.
        sResult = If(bOK AndAlso lFailed = 0, Dictionary.gsTranslate(oClientInfo, "Prozess erfolgreich beendet"), Dictionary.gsTranslate(oClientInfo, "Prozess mit Fehlern beendet"))
        Dim oHtml As New StringBuilder
        oHtml.Append("<html><head><meta charset=""utf-8""><title>" & HttpUtility.HtmlEncode(sClass) & "</title></head><body>")
        oHtml.Append("<h1>" & HttpUtility.HtmlEncode(sClass) & "</h1>")
        oHtml.Append("<div class=""result"" data-ok=""" & If(bOK AndAlso lFailed = 0, "1", "0") & """>" & HttpUtility.HtmlEncode(sResult) & "</div>")
        oHtml.Append("<div class=""counts"">" & HttpUtility.HtmlEncode(Dictionary.gsTranslate(oClientInfo, "Elemente")) & ": <span class=""items"">" & colItems.Count & "</span>, " &
                     HttpUtility.HtmlEncode(Dictionary.gsTranslate(oClientInfo, "verarbeitet")) & ": <span class=""done"">" & lDone & "</span>, " &
                     HttpUtility.HtmlEncode(Dictionary.gsTranslate(oClientInfo, "fehlerhaft")) & ": <span class=""failed"">" & lFailed & "</span></div>")
        oHtml.Append("<ul class=""errors"">")
        ' Lists what the process added to oErrors since the clear at the start, each HTML-encoded.
        For Each oError As ClientErrors.ClientError In oClientInfo.oErrors
            oHtml.Append("<li>" & HttpUtility.HtmlEncode(oError.sDescription) & "</li>")
        Next
        oHtml.Append("</ul></body></html>")
        Return oHtml.ToString()
    End Function
End Class
