Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.CMS.CMSContentTypes.wfICMSContentTypes

''' <summary>
''' The plain text content type of the portal: a content shows its stored HTML (tdCMSContents.ContentHTML).
''' </summary>
Public Class ASPCMSTextContent
    Implements ICMSContentTypeClass

    Public Function gsGetContent(ByVal oInfo As ASPCMSInfo, ByVal lContentID As Integer) As String Implements ICMSContentTypeClass.gsGetContent
        Return CStr(DataParams.gvntGetParamValue(oInfo.oClientInfo, "SELECT ContentHTML FROM tdCMSContents WHERE ContentID=@p0", PublicEnums.wfEnumDataSources.wfSourceDB, "", lContentID))
    End Function

End Class
