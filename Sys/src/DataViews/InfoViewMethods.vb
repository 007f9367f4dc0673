Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.DataViews

    ''' <summary>
    ''' Info views: small read-only HTML blocks kept as layouts (tsInfoViews: InfoViewName, InfoViewHTML)
    ''' that pages place with $InfoView_&lt;name&gt;$.
    ''' </summary>
    Public Class InfoViewMethods

        Public Shared Function gsWriteInfoView(ByVal oClientInfo As ClientInfo, ByVal sInfoView As String, Optional ByVal sParams As String = "", Optional ByVal bWithFrame As Boolean = True, Optional ByVal bEdit As Boolean = False) As String
            Dim sHTML As String = CStr(DataParams.gvntGetParamValue(oClientInfo, "SELECT InfoViewHTML FROM tsInfoViews WHERE InfoViewName=@p0", PublicEnums.wfEnumDataSources.wfDataSourceDB, "", sInfoView))
            If bWithFrame AndAlso sHTML <> "" Then sHTML = "<div class=""InfoView"">" & sHTML & "</div>"
            Return sHTML
        End Function

    End Class

End Namespace
