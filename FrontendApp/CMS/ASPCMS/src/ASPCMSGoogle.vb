Imports dorrador.Sys.Data

''' <summary>
''' Page-call logging of the portal (general properties Logging, InternalLogging, HostLogging):
''' one row in tdCMSPageLog per page call. Calls of logged-in ERP users are logged only with
''' InternalLogging, the visitor's host address only with HostLogging.
''' </summary>
Public Class ASPCMSGoogle

    Public Shared Function gbWriteLog(ByVal oInfo As ASPCMSInfo) As Boolean
        Dim sHost As String = ""
        If Not oInfo.bLogging Then Return True
        If oInfo.sUserClientID <> "" And Not oInfo.bInternalLogging Then Return True
        Try
            If oInfo.bHostLogging AndAlso oInfo.oRequest IsNot Nothing Then sHost = oInfo.oRequest.UserHostAddress
            DataParams.glParamExecute(oInfo.oClientInfo, "INSERT INTO tdCMSPageLog (LogDate, SiteID, SiteGroupID, Language, HostAddress) VALUES (@p0, @p1, @p2, @p3, @p4)", PublicEnums.wfEnumDataSources.wfSourceDB, Date.Now, oInfo.lSiteID, oInfo.lGroupID, oInfo.sLanguage, sHost)
            Return True
        Catch ex As Exception
            oInfo.oClientInfo.LogSysEvent("ASPCMSGoogle.gbWriteLog: " & ex.Message)
            Return False
        End Try
    End Function

End Class
