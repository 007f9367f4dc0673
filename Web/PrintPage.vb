Imports System.Collections.Specialized
Imports System.Web
Imports System.Web.SessionState
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.Print

''' <summary>
''' ie50/system/printvariants/print.aspx: a sales order, purchase order, reminder or custom report as one HTML
''' page of its print form (001's DataFunctions.gfsGetOrderHTML). Parameters: Type (Sales, Purchase, Reminder,
''' Report), ID (order, reminder or custom report), FormID (0 = the form the data names), Preview (-1/1),
''' Zoom (10..100), DlgParams (report parameters), Direct (1: direct print). The handlers registered for the
''' "PrintForm" event of "Print" (and for the before-event "PrintFormDirect" on direct print) may add a script
''' to the page (printer selection).
''' </summary>
Public Class PrintPage
    Implements IHttpHandler, IRequiresSessionState

    Public Const gsEventPublisher As String = "Print"
    Public Const gsEventPrintForm As String = "PrintForm"
    Public Const gsEventPrintFormDirect As String = "PrintFormDirect"

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal oContext As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim oClientInfo As ClientInfo = PageParams.goGetClientInfo(oContext)
        If oClientInfo Is Nothing Then Return
        oContext.Response.Write(gsRender(oClientInfo, PageParams.gcolParams(oContext)))
    End Sub

    ''' <summary>The page for the request parameters oParams.</summary>
    Public Shared Function gsRender(ByVal oClientInfo As ClientInfo, ByVal oParams As NameValueCollection) As String
        Dim sType As String = If(oParams("Type"), "")
        Dim lID As Integer = Sys.Tools.DataTypeFunctions.glCInt(oParams("ID"))
        Dim lFormID As Integer = Sys.Tools.DataTypeFunctions.glCInt(oParams("FormID"))
        Dim bPreview As Boolean = Sys.Tools.DataTypeFunctions.gbCBool(oParams("Preview"))
        Dim lZoom As Integer = Sys.Tools.DataTypeFunctions.glCInt(oParams("Zoom"))
        Dim sMsg As String = ""
        If lZoom = 0 Then lZoom = 100
        If If(oParams("DlgParams"), "") <> "" Then ClientValues.gbSetClientValue(oClientInfo, "ReportParams", oParams("DlgParams"))

        Dim fsHTML As Sys.Tools.FastString = DataFunctions.gfsGetOrderHTML(oClientInfo, lID, lFormID, sType, bPreview, lZoom)
        If fsHTML Is Nothing Then
            Return "<html><body><p id=""error"">" & HttpUtility.HtmlEncode(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der Beleg konnte nicht gedruckt werden.")) & "</p></body></html>"
        End If
        Dim sHTML As String = fsHTML.sString
        Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, gsEventPublisher, gsEventPrintForm, ClientValues.gsGetClientValue(oClientInfo, "CurrentPrintForm"), Nothing, sMsg)
        If Sys.Tools.DataTypeFunctions.gbCBool(oParams("Direct")) Then
            ' The direct-print script asks the server for the form's printer (page variable sFormID) by a synchronous request.
            Dim sDirect As String = ""
            Dim lPrintForm As Integer = ClientValues.glGetClientValue(oClientInfo, "CurrentPrintForm", lFormID)
            Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, gsEventPublisher, gsEventPrintFormDirect, CStr(lPrintForm), Nothing, sDirect)
            sMsg &= vbCrLf & "var sFormID='" & lPrintForm & "';" & vbCrLf &
                "function gsCallServerMethod(sURL, sData) { var oRequest = new XMLHttpRequest(); oRequest.open(sData ? 'POST' : 'GET', sURL, false); oRequest.send(sData || null); return oRequest.responseText; }" & vbCrLf & sDirect
        End If
        If sMsg <> "" Then sHTML = sHTML.Replace("</html>", "<script type=""text/javascript"">" & sMsg & "</script></html>")
        Return sHTML
    End Function
End Class

''' <summary>
''' System/CustomReporting/reportprintchoice.aspx?ReportID=: a custom report with its sub-reports as one HTML
''' page (001's PrintOutput and DataFunctions.gfsGetMasterReportHTML). DlgParams are the report parameters.
''' </summary>
Public Class ReportPrintChoicePage
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal oContext As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim oClientInfo As ClientInfo = PageParams.goGetClientInfo(oContext)
        If oClientInfo Is Nothing Then Return
        oContext.Response.Write(gsRender(oClientInfo, PageParams.gcolParams(oContext)))
    End Sub

    ''' <summary>The page for the request parameters oParams (ReportID, DlgParams).</summary>
    Public Shared Function gsRender(ByVal oClientInfo As ClientInfo, ByVal oParams As NameValueCollection) As String
        Dim oOutput As New PrintOutput
        oOutput.bLoadReport(oClientInfo, Sys.Tools.DataTypeFunctions.glCInt(oParams("ReportID")))
        For Each oPrint As Print In oOutput
            oPrint.sReportParamsXML = If(oParams("DlgParams"), "")
        Next
        Try
            Return oOutput.fsHTML(oClientInfo).sString
        Catch ex As Exception
            ' The print engine fails when a report or its form is missing.
            oClientInfo.LogSysEvent("reportprintchoice.aspx: " & ex.Message)
            Return "<html><body><p id=""error"">" & HttpUtility.HtmlEncode(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der Bericht konnte nicht gedruckt werden.")) & "</p></body></html>"
        End Try
    End Function
End Class
