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

        ''' <summary>sText in the language sLanguage (e.g. an order's language); "" means the user's language.</summary>
        Public Function gsTranslateUserLanguage(ByVal oClientInfo As ClientInfo, ByVal sText As String, Optional ByVal sLanguage As String = "", Optional ByVal sContext As String = "") As String
            ' a text with a context (e.g. "S:12" a CMS site) may have its own translation under "context|text"
            If sContext <> "" Then
                Dim sKey As String = sContext & "|" & sText
                Dim sContextText As String = gsTranslate(oClientInfo, sKey, sLanguage)
                If sContextText <> sKey Then Return sContextText
            End If
            Return gsTranslate(oClientInfo, sText, sLanguage)
        End Function

        ''' <summary>Translates every text of the array in place into the user's language.</summary>
        Public Function gbTranslateArray(ByVal oClientInfo As ClientInfo, ByVal asTexts() As String) As Boolean
            If asTexts Is Nothing Then Return False
            For lIndex As Integer = 0 To asTexts.Length - 1
                asTexts(lIndex) = gsTranslate(oClientInfo, asTexts(lIndex))
            Next
            Return True
        End Function

        ''' <summary>The description of a database field (tsDataViewFields.FieldDesc), translated; the field name if it has none.</summary>
        Public Function gsGetDBFieldDescription(ByVal oClientInfo As ClientInfo, ByVal sFieldName As String) As String
            Dim vValue As Object = DataParams.gvntGetParamValue(oClientInfo, "SELECT TOP 1 FieldDesc FROM tsDataViewFields WHERE FieldName=@p0 AND FieldDesc<>''",
                wfEnumDataSources.wfDataSourceDB, Nothing, sFieldName)
            If vValue Is Nothing OrElse IsDBNull(vValue) Then Return sFieldName
            Return gsTranslate(oClientInfo, CStr(vValue))
        End Function

    End Module

End Namespace
