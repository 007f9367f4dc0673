Imports Microsoft.VisualBasic

Namespace Global.dorrador.Sys.Xml

    ''' <summary>Reading dialog parameter XML (<DlgParams><txtX>value</txtX>...</DlgParams>).</summary>
    Public Module XmlFunctions

        Private Function moLoad(ByVal sXml As String) As Global.System.Xml.XmlDocument
            Dim oDoc As New Global.System.Xml.XmlDocument
            If sXml Is Nothing OrElse sXml.Trim() = "" Then Return Nothing
            Try
                oDoc.LoadXml(sXml)
            Catch ex As Global.System.Xml.XmlException
                ' A list of elements without one root element
                Try
                    oDoc.LoadXml("<root>" & sXml & "</root>")
                Catch ex2 As Global.System.Xml.XmlException
                    Return Nothing
                End Try
            End Try
            Return oDoc
        End Function

        ''' <summary>Text of the first element named sTag anywhere in sXml; sDefault if it is missing or empty.</summary>
        Public Function gsGetXMLText(ByVal sXml As String, ByVal sTag As String, Optional ByVal sDefault As String = "") As String
            Dim oDoc As Global.System.Xml.XmlDocument = moLoad(sXml)
            If oDoc Is Nothing OrElse sTag Is Nothing OrElse sTag = "" Then Return sDefault
            Dim oNodes As Global.System.Xml.XmlNodeList = oDoc.GetElementsByTagName(sTag)
            If oNodes.Count = 0 Then Return sDefault
            Dim sText As String = oNodes(0).InnerText
            If sText = "" Then Return sDefault
            Return sText
        End Function

        ''' <summary>
        ''' Builds a WHERE clause from a map "tag:condition;tag:condition;...": for each tag with a non-empty
        ''' value in sXml, $1 in the condition becomes the value (quotes doubled) and $Date$ a SQL date of it;
        ''' the conditions are joined with AND ("" if none applies).
        ''' </summary>
        Public Function gsBuildClauseFromXML(ByVal sMap As String, ByVal sXml As String) As String
            Dim sClause As String = ""
            Dim sValue As String
            Dim sCondition As String
            Dim lPos As Integer

            For Each sItem As String In Strings.Split(If(sMap, ""), ";")
                lPos = sItem.IndexOf(":"c)
                If lPos > 0 Then
                    sValue = gsGetXMLText(sXml, sItem.Substring(0, lPos).Trim())
                    If sValue <> "" Then
                        sCondition = sItem.Substring(lPos + 1)
                        If sCondition.Contains("$Date$") Then
                            sCondition = sCondition.Replace("$Date$", msDate2Sql(sValue))
                        End If
                        sCondition = sCondition.Replace("$1", sValue.Replace("'", "''"))
                        If sClause <> "" Then sClause &= " AND "
                        sClause &= sCondition
                    End If
                End If
            Next
            Return sClause
        End Function

        Private Function msDate2Sql(ByVal sValue As String) As String
            Return Data.DataTools.gsDate2Sql(sValue)
        End Function

        Public Function gsXMLEncode(ByVal sText As String) As String
            If sText Is Nothing Then Return ""
            Return sText.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&apos;")
        End Function


        ''' <summary>The text of oNode's child element sChildName; sDefault when there is none.</summary>
        Public Function gsGetXMLSubNodeText(ByVal oNode As XmlNode, ByVal sChildName As String, Optional ByVal sDefault As String = "") As String
            If oNode Is Nothing Then Return sDefault
            Dim oChild As XmlNode = oNode.selectSingleNode(sChildName)
            If oChild Is Nothing Then Return sDefault
            Return oChild.text
        End Function


        ''' <summary>
        ''' Encrypts a text with a key (AES, the key's SHA-256 as key) as &lt;wfXML&gt;cipher&lt;/wfXML&gt;; the cipher
        ''' is URL-safe base64, so it can travel in links.
        ''' </summary>
        Public Function gsXMLEncrypt(ByVal sText As String, ByVal sKey As String) As String
            Return "<wfXML>" & Sys.Tools.BasicFunctions.gsEncrypt(sText, sKey) & "</wfXML>"
        End Function

        ''' <summary>The text of gsXMLEncrypt (with or without the wfXML element); "" when it cannot be decrypted.</summary>
        Public Function gsXMLDecrypt(ByVal sCipher As String, ByVal sKey As String) As String
            sCipher = If(sCipher, "")
            If sCipher.StartsWith("<wfXML>") AndAlso sCipher.EndsWith("</wfXML>") Then sCipher = sCipher.Substring(7, sCipher.Length - 15)
            Return Sys.Tools.BasicFunctions.gsDecrypt(sCipher, sKey)
        End Function

    End Module

End Namespace
