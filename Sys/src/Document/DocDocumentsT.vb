Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Namespace Global.dorrador.Sys.Document

    ''' <summary>
    ''' Documents of the customer database (tdDocuments: DocumentID, DocumentPath) as links: the files lie in
    ''' the documents folder of the database, served as /CustomUpload/&lt;encoded database&gt;/Documents/.
    ''' </summary>
    Public Class DocDocumentsT

        ''' <summary>URL of a document ("" when it does not exist).</summary>
        Public Shared Function gsGetDocumentLink(ByVal oClientInfo As ClientInfo, ByVal bSSL As Boolean, ByVal lDocumentID As Integer, Optional ByVal bDownload As Boolean = False, Optional ByVal sDesc As String = "", Optional ByVal sTarget As String = "") As String
            Dim sFile As String = CStr(DataParams.gvntGetParamValue(oClientInfo, "SELECT DocumentPath FROM tdDocuments WHERE DocumentID=@p0", PublicEnums.wfEnumDataSources.wfDataSourceDB, "", lDocumentID))
            If sFile = "" Then Return ""
            Dim sUrl As String = SysOptions.sWebRootName(bSSL, oClientInfo.sAppName) & "/CustomUpload/" & StringFunctions.gsEncryptString(oClientInfo.oClientProperties.sCurrentDatabase) & "/Documents/" & Uri.EscapeDataString(sFile)
            If sDesc = "" Then Return sUrl
            Return "<a href=""" & sUrl & """" & If(sTarget <> "", " target=""" & sTarget & """", "") & ">" & Global.System.Web.HttpUtility.HtmlEncode(sDesc) & "</a>"
        End Function

        ''' <summary>
        ''' Replaces the document markers of a text: $Doc,&lt;id&gt;$ by the document's URL,
        ''' $Doc,&lt;id&gt;,&lt;text&gt;$ by a link with that text.
        ''' </summary>
        Public Shared Function gsFillDocuments(ByVal oClientInfo As ClientInfo, ByVal sText As String, ByVal bSSL As Boolean) As String
            Dim lStart As Integer
            Dim lEnd As Integer
            If sText Is Nothing Then Return ""
            lStart = sText.IndexOf("$Doc,", StringComparison.Ordinal)
            Do While lStart >= 0
                lEnd = sText.IndexOf("$"c, lStart + 5)
                If lEnd < 0 Then Exit Do
                Dim asParts As String() = sText.Substring(lStart + 5, lEnd - lStart - 5).Split(New Char() {","c}, 2)
                Dim sLink As String = gsGetDocumentLink(oClientInfo, bSSL, DataTypeFunctions.glCInt(asParts(0)), False, If(asParts.Length > 1, asParts(1), ""), "_blank")
                sText = sText.Substring(0, lStart) & sLink & sText.Substring(lEnd + 1)
                lStart = sText.IndexOf("$Doc,", lStart + sLink.Length, StringComparison.Ordinal)
            Loop
            Return sText
        End Function

        ''' <summary>Deletes a document: its row, its stored content (private documents) and its permission rows.</summary>
        Public Shared Function gbDeleteDocument(ByVal oClientInfo As ClientInfo, ByVal lDocumentID As Integer) As Boolean
            Const lDS As Integer = PublicEnums.wfEnumDataSources.wfDataSourceDefault
            Dim lStorageID As Integer = DataTypeFunctions.glCInt(DataParams.gvntGetParamValue(oClientInfo, "SELECT PrivateDocID FROM tdDocuments WHERE DocumentID=@p0", lDS, 0, lDocumentID))
            If lStorageID > 0 Then DataParams.glParamExecute(oClientInfo, "DELETE FROM tdDocumentStorage WHERE StorageID=@p0", lDS, lStorageID)
            DataParams.glParamExecute(oClientInfo, "DELETE FROM tsSecItemApprovals WHERE EntityID=@p0 AND ItemID=@p1", lDS, DocPermissions.glDocumentEntityID, lDocumentID)
            Return DataParams.glParamExecute(oClientInfo, "DELETE FROM tdDocuments WHERE DocumentID=@p0", lDS, lDocumentID) > 0
        End Function

    End Class

End Namespace
