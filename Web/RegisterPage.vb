Imports System.Web
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.ASPRegistration

''' <summary>
''' ie50/useraccounts/register/register.aspx: the demo registration form. A post becomes the form's
''' &lt;DlgParams&gt; XML (one node per field) for DemoUser.gbInitFromXML; the required fields and the
''' free login name are checked, then DemoUser.gsAddNewDemoUser registers the user. Works with the
''' portal's client ("WebShop").
''' </summary>
Public Class RegisterPage
    Implements IHttpHandler

    ''' <summary>
    ''' Comma-separated list handed as is to DemoUser.gsCheckRequiredFields; each of these five
    ''' names is also one of the inputs the form below renders, so a user can always fill them.
    ''' </summary>
    Public Const gsRequiredFields As String = "UserLogIn,UserEmail,UserFirstName,UserLastName,UserLanguage"

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal oContext As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim oRequest As HttpRequest = oContext.Request
        Dim oResponse As HttpResponse = oContext.Response
        oResponse.ContentType = PageParams.gsContentTypeHtml
        oResponse.Write("<html><head><title>Registrierung</title></head><body>")
        ' Only a post runs the registration; a plain request shows the empty form. The result
        ' paragraph is written before the form, so it appears above the fields.
        If oRequest.HttpMethod = "POST" Then
            oResponse.Write("<p id=""Result"">" & HttpUtility.HtmlEncode(gsRegister(oContext)) & "</p>")
        End If
        oResponse.Write("<form method=""post"" action=""register.aspx"">")
        For Each sField As String In New String() {"UserLogIn", "UserPWD", "UserTitle", "UserFirstName", "UserLastName", "UserCompany", "UserStreet", "UserPostalCode", "UserCity", "UserCountry", "UserEmail", "UserTelephone", "UserLanguage"}
            ' Each input is refilled with its posted value so a rejected entry can be corrected
            ' without retyping; on a first visit Form(sField) is Nothing and the value stays
            ' empty.
            oResponse.Write("<div>" & sField & " <input name=""" & sField & """ value=""" & HttpUtility.HtmlAttributeEncode(oRequest.Form(sField)) & """></div>")
        Next
        oResponse.Write("<input type=""submit"" value=""Registrieren""></form></body></html>")
    End Sub

    ''' <summary>Runs the registration of the posted form; "OK" or the message to show.</summary>
    Public Shared Function gsRegister(ByVal oContext As HttpContext) As String
        Dim oClientInfo As ClientInfo = Nothing
        ' The registration runs under the portal client, not under a user login; Nothing here
        ' means that client could not be obtained, and the Finally below is never reached.
        oClientInfo = WebClient.goPortalClientInfo()
        If oClientInfo Is Nothing Then Return "Login failed"
        If oClientInfo.sAppPath = "" Then oClientInfo.sAppPath = oContext.Request.PhysicalApplicationPath
        Try
            Dim sXml As New Text.StringBuilder("<DlgParams>")
            For Each sKey As String In oContext.Request.Form.AllKeys
                ' Only keys that XmlConvert.EncodeName leaves unchanged are usable as element
                ' names as they stand; for example "User Name" encodes to "User_x0020_Name" and is
                ' skipped, as is the Nothing key of a value without a name.
                If sKey Is Nothing OrElse Not Xml.XmlConvert.EncodeName(sKey) = sKey Then Continue For
                sXml.Append("<" & sKey & ">" & Sys.Xml.XmlFunctions.gsXMLEncode(oContext.Request.Form(sKey)) & "</" & sKey & ">")
            Next
            sXml.Append("</DlgParams>")
            Dim oUser As New DemoUser
            If Not oUser.gbInitFromXML(oClientInfo, sXml.ToString()) Then Return "Fehler in den Formulardaten"
            Dim sMissing As String = oUser.gsCheckRequiredFields(oClientInfo, gsRequiredFields)
            ' gsCheckRequiredFields answers "OK" or the missing field names, which are appended to
            ' the translated prompt.
            If sMissing <> "OK" Then Return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte füllen Sie folgende Felder aus:") & " " & sMissing
            ' The login name is checked against existing users only after the form data has passed
            ' both earlier checks.
            If Not DemoUser.bCheckLogin(oClientInfo, oContext.Request.Form("UserLogIn")) Then Return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie einen anderen Benutzernamen!")
            Return oUser.gsAddNewDemoUser(oClientInfo, True)
        Finally
            ' The portal client obtained above is logged off on every path out of the Try,
            ' including the early returns and any exception.
            ClientLogin.gbLogoff(oClientInfo)
        End Try
    End Function
End Class
