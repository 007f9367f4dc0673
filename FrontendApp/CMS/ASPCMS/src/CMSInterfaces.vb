' The add-in and content-type interfaces of the CMS. They take ASPCMSInfo, so they live in this
' part under the namespaces the code names.

Namespace Global.dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin

    ''' <summary>An add-in that runs a posted command before (bAfter False) or after the page is built.</summary>
    Public Interface ICMSAddin
        Function gbRunAction(ByVal oInfo As dorrador.FrontendApp.CMS.ASPCMS.ASPCMSInfo, ByVal bAfter As Boolean) As Boolean
    End Interface

    ''' <summary>An add-in that prepares the info of a site type before its layout is built.</summary>
    Public Interface ICMSAddinInit
        Function gbInitSiteType(ByVal oInfo As dorrador.FrontendApp.CMS.ASPCMS.ASPCMSInfo, ByVal lSiteTypeID As Integer) As Boolean
    End Interface

    ''' <summary>An add-in that filters the HTML of a site type's layout by the visitor's permissions.</summary>
    Public Interface ICMSAddinPermission
        Function gsCheckPermission(ByVal oInfo As dorrador.FrontendApp.CMS.ASPCMS.ASPCMSInfo, ByVal lSiteTypeID As Integer, ByVal sHTML As String) As String
    End Interface

End Namespace

Namespace Global.dorrador.BusinessTasks.CMS.CMSContentTypes.wfICMSContentTypes

    ''' <summary>The class that renders the contents of one content type (menus, lists, texts).</summary>
    Public Interface ICMSContentTypeClass
        Function gsGetContent(ByVal oInfo As dorrador.FrontendApp.CMS.ASPCMS.ASPCMSInfo, ByVal lContentID As Integer) As String
    End Interface

End Namespace
