Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.Main

    ''' <summary>
    ''' The translation dictionary: the program's texts are German; tsDictionary holds their
    ''' translations per language (DictText, Language, Translation). German ("D") or a text
    ''' without a translation stays as it is.
    ''' </summary>
    Public Module Dictionary

        Public Function gsTranslate(ByVal oClientInfo As ClientInfo, ByVal sText As String, Optional ByVal sLanguage As String = "") As String
            If sText Is Nothing OrElse sText = "" Then Return ""
            If sLanguage = "" AndAlso oClientInfo IsNot Nothing Then sLanguage = oClientInfo.oClientProperties.sCurrentLanguage
            If sLanguage Is Nothing OrElse sLanguage = "" OrElse String.Equals(sLanguage, "D", StringComparison.OrdinalIgnoreCase) Then Return sText
            Dim vValue As Object = DataParams.gvntGetParamValue(oClientInfo,
                "SELECT Translation FROM tsDictionary WHERE DictText=@p0 AND Language=@p1",
                wfEnumDataSources.wfServerTableData, Nothing, sText, sLanguage)
            If vValue Is Nothing OrElse IsDBNull(vValue) OrElse CStr(vValue) = "" Then Return sText
            Return CStr(vValue)
        End Function

    End Module

End Namespace
