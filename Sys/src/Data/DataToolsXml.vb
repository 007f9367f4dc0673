Namespace Global.dorrador.Sys.Data

    Partial Public Module DataTools

        ''' <summary>
        ''' The current row of a recordset as &lt;RECORD&gt;&lt;Column&gt;value&lt;/Column&gt;...&lt;/RECORD&gt;
        ''' (values XML-encoded, NULL as empty element); with bAllRecords every row from the current one on.
        ''' </summary>
        Public Function gsRecord2Xml(ByVal rs As Recordset, Optional ByVal bAllRecords As Boolean = False) As String
            Dim oXml As New Global.System.Text.StringBuilder
            If rs Is Nothing Then Return ""
            Do While Not rs.EOF
                oXml.Append("<RECORD>")
                For Each oField As Field In rs.Fields
                    oXml.Append("<" & oField.Name & ">" & Sys.Xml.XmlFunctions.gsXMLEncode(msXmlValue(oField)) & "</" & oField.Name & ">")
                Next
                oXml.Append("</RECORD>" & vbCrLf)
                If Not bAllRecords Then Exit Do
                rs.MoveNext()
            Loop
            Return oXml.ToString()
        End Function

        ''' <summary>All rows of a recordset (from the first) as &lt;RECORD&gt; elements.</summary>
        Public Function gsRecordset2Xml(ByVal rs As Recordset, Optional ByVal bFromFirst As Boolean = True) As String
            If rs Is Nothing Then Return ""
            If bFromFirst AndAlso rs.RecordCount > 0 Then rs.MoveFirst()
            Return gsRecord2Xml(rs, True)
        End Function

        Private Function msXmlValue(ByVal oField As Field) As String
            Dim vntValue As Object = oField.Value
            If vntValue Is Nothing OrElse TypeOf vntValue Is DBNull Then Return ""
            If TypeOf vntValue Is Date Then Return CDate(vntValue).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            If TypeOf vntValue Is Boolean Then Return If(CBool(vntValue), "-1", "0")
            Return Convert.ToString(vntValue, Globalization.CultureInfo.InvariantCulture)
        End Function

    End Module

End Namespace
