Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

''' <summary>
''' Resolves one content of a page ($Content:n$ / $DirectContent:n$): the content shown for the
''' current status (alternative content), its read permission, the HTML of its content type class,
''' then translation, evaluation and formatting as for all portal texts.
''' </summary>
Public Class ASPCMSContent

    Public Function sGetContent(ByVal oInfo As ASPCMSInfo, ByVal lContentID As Integer, ByVal lContentTypeID As Integer) As String
        Dim lAltContentID As Integer
        Dim sContent As String

        ' the status of the content may switch to an alternative content
        lAltContentID = ASPCMSFunctions.glGetAlternativeModeID(oInfo, lContentID, ASPCMSFunctions.wfEnumAlternativeMode.wfAlternativeContent)
        If lAltContentID <> 0 Then lContentID = lAltContentID

        If DataMethods.glGetDBValue(oInfo.oClientInfo, "CheckRights", "tdCMSContents", "ContentID=" & lContentID, 0, PublicEnums.wfEnumDataSources.wfSourceDB) <> 0 Then
            If Not ASPCMSFunctions.gbCheckPermission(oInfo, lContentID, 5000) Then Return ""
        End If

        sContent = oInfo.oMenu.sGetMenu(oInfo, lContentTypeID, lContentID)
        sContent = ASPCMSFunctions.gsTranslateContent(oInfo.oClientInfo, sContent, oInfo.sLanguage)
        sContent = ASPCMSFunctions.gsEvalContent(oInfo, sContent)
        sContent = ASPCMSFunctions.gsFormatContent(oInfo, sContent)
        Return sContent
    End Function

End Class
