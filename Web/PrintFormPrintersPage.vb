Imports System.Web
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.Print

''' <summary>
''' ie50/system/printvariants/printformprinters/printformprintersdetailsprocess.aspx?Cmd=GetPrinterPath&amp;FormID=:
''' the server method that the direct-print script (PrintFormPrinter.OnBefore) calls. It answers ";" and the
''' printer path of the form for the current user (PrintFormPrinter.msGetPrinterPath), ";" alone when none is set.
''' </summary>
Public Class PrintFormPrintersPage
    Implements IHttpHandler, SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal oContext As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim oClientInfo As ClientInfo = PageParams.goGetClientInfo(oContext)
        If oClientInfo Is Nothing Then Return
        If PageParams.gsParam(oContext, "Cmd") <> "GetPrinterPath" Then
            oContext.Response.StatusCode = 404
            Return
        End If
        oContext.Response.ContentType = "text/plain; charset=utf-8"
        oContext.Response.Write(";" & PrintFormPrinter.msGetPrinterPath(oClientInfo, Sys.Tools.DataTypeFunctions.glCInt(PageParams.gsParam(oContext, "FormID"))))
    End Sub
End Class
