Imports System.Net
Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.Main

    ''' <summary>
    ''' Business links: calls a method of a partner system over HTTP. The partner's address is
    ''' tsBusinessLinks.PartnerURL of the partner ID (system database), environment variables written
    ''' %NAME% replaced (the seed's %PARTNER_PORT% comes from settings.env through start.sh); the call is a POST of the
    ''' XML to PartnerURL?Method=..&amp;Param1=..&amp;Param2=.., the answer's body is the result.
    ''' </summary>
    Public Module BusinessLinks

        Public Function gbSendPartnerMethod(ByVal oClientInfo As ClientInfo, ByVal lPartnerID As Integer, ByVal sMethod As String, ByVal sXml As String, ByVal lParam1 As Integer, ByVal lParam2 As Integer, ByRef sResult As String) As Boolean
            Dim sUrl As String
            sResult = ""
            sUrl = Global.System.Environment.ExpandEnvironmentVariables(CStr(DataParams.gvntGetParamValue(oClientInfo, "SELECT PartnerURL FROM tsBusinessLinks WHERE PartnerID=@p0", Data.PublicEnums.wfEnumDataSources.wfSysData, "", lPartnerID)))
            If sUrl = "" Then
                sResult = "No business link for partner " & CStr(lPartnerID)
                oClientInfo.LogSysEvent("BusinessLinks.gbSendPartnerMethod: " & sResult)
                Return False
            End If
            sUrl = sUrl & If(sUrl.Contains("?"), "&", "?") & "Method=" & Uri.EscapeDataString(sMethod) & "&Param1=" & CStr(lParam1) & "&Param2=" & CStr(lParam2)
            Try
                Using oClient As New WebClient()
                    oClient.Encoding = Global.System.Text.Encoding.UTF8
                    oClient.Headers(HttpRequestHeader.ContentType) = "text/xml; charset=utf-8"
                    sResult = oClient.UploadString(sUrl, "POST", If(sXml, ""))
                End Using
                Return True
            Catch ex As WebException
                If ex.Response IsNot Nothing Then
                    Using oReader As New IO.StreamReader(ex.Response.GetResponseStream())
                        sResult = oReader.ReadToEnd()
                    End Using
                Else
                    sResult = ex.Message
                End If
                oClientInfo.LogSysEvent("BusinessLinks.gbSendPartnerMethod " & sMethod & ": " & sResult)
                Return False
            End Try
        End Function

    End Module

End Namespace
