Namespace Global.dorrador.Sys.Data

    Partial Public Module DataTools

        ''' <summary>
        ''' The current row of a recordset as &lt;RECORD&gt;&lt;Column&gt;value&lt;/Column&gt;...&lt;/RECORD&gt;
        ''' (values XML-encoded, NULL as empty element; without the RECORD element when bRecordTag is False);
        ''' "" at EOF. The position stays where it is.
        ''' </summary>
        Public Function gsRecord2Xml(ByVal rs As Recordset, Optional ByVal bRecordTag As Boolean = True) As String
            Dim oXml As New Global.System.Text.StringBuilder
            If rs Is Nothing OrElse rs.EOF Then Return ""
            If bRecordTag Then oXml.Append("<RECORD>")
            For Each oField As Field In rs.Fields
                oXml.Append("<" & oField.Name & ">" & Sys.Xml.XmlFunctions.gsXMLEncode(msXmlValue(oField)) & "</" & oField.Name & ">")
            Next
            If bRecordTag Then oXml.Append("</RECORD>")
            oXml.Append(vbCrLf)
            Return oXml.ToString()
        End Function

        ''' <summary>All rows of a recordset (from the first) as &lt;RECORD&gt; elements; afterwards the recordset is at EOF.</summary>
        Public Function gsRecordset2Xml(ByVal rs As Recordset, Optional ByVal bRecordTag As Boolean = True) As String
            Dim oXml As New Global.System.Text.StringBuilder
            If rs Is Nothing Then Return ""
            If rs.RecordCount > 0 Then rs.MoveFirst()
            Do While Not rs.EOF
                oXml.Append(gsRecord2Xml(rs, bRecordTag))
                rs.MoveNext()
            Loop
            Return oXml.ToString()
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
