Imports System.Globalization

Namespace Global.dorrador.Sys.Data

    Partial Public Module DataTools

        ''' <summary>
        ''' All rows of a recordset as XML: &lt;Recordset&gt;&lt;Row&gt;&lt;Column t="type"&gt;&lt;![CDATA[value]]&gt;&lt;/Column&gt;...
        ''' A NULL value leaves its column out of the row. gbInsertFromXML reads this back.
        ''' </summary>
        Public Function gsRecordset2XmlCData(ByVal rs As Recordset) As String
            ' Reads from the current row to EOF and leaves rs there; rs must be on its first row
            ' to get every row.
            Dim oXml As New Global.System.Text.StringBuilder("<Recordset>")
            Do While Not rs.EOF
                oXml.Append("<Row>")
                For Each oField As Field In rs.Fields
                    Dim vValue As Object = oField.Value
                    ' A NULL column is left out, so gbInsertFromXML does not name it and the
                    ' table's default applies.
                    If vValue Is Nothing OrElse IsDBNull(vValue) Then Continue For
                    Dim sType As String = "s"
                    Dim sText As String
                    If TypeOf vValue Is Date Then
                        sType = "d"
                        sText = CDate(vValue).ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture)
                    ElseIf TypeOf vValue Is Integer OrElse TypeOf vValue Is Long OrElse TypeOf vValue Is Short OrElse TypeOf vValue Is Byte Then
                        sType = "i"
                        sText = Convert.ToString(vValue, CultureInfo.InvariantCulture)
                    ElseIf TypeOf vValue Is Decimal OrElse TypeOf vValue Is Double OrElse TypeOf vValue Is Single Then
                        sType = "n"
                        ' A Double or Single outside Decimal range makes Convert.ToDecimal throw
                        ' OverflowException.
                        sText = Convert.ToDecimal(vValue).ToString(CultureInfo.InvariantCulture)
                    ElseIf TypeOf vValue Is Boolean Then
                        sType = "i"
                        ' Booleans go out as integers, so True is read back as Integer -1.
                        sText = If(CBool(vValue), "-1", "0")
                    Else
                        sText = Convert.ToString(vValue, CultureInfo.InvariantCulture)
                    End If
                    ' The field name becomes the element name as it stands, so it must be a valid
                    ' XML name.
                    oXml.Append("<").Append(oField.Name).Append(" t=""").Append(sType).Append("""><![CDATA[")
                    ' "]]>" would end the CDATA early, so it is split across two sections: "a]]>b"
                    ' becomes "a]]]]><![CDATA[>b", and InnerText joins it back to "a]]>b".
                    oXml.Append(sText.Replace("]]>", "]]]]><![CDATA[>")).Append("]]></").Append(oField.Name).Append(">")
                Next
                oXml.Append("</Row>")
                rs.MoveNext()
            Loop
            oXml.Append("</Recordset>")
            Return oXml.ToString()
        End Function

        ''' <summary>
        ''' Inserts every row element below oRootNode (as gsRecordset2XmlCData writes them) into
        ''' sTable. The comma-separated sFields get the values at the same place in sValues instead
        ''' of the row's own; the value $RECORDID$ draws a new ID of the table. True when every row
        ''' was inserted.
        ''' </summary>
        Public Function gbInsertFromXML(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal oRootNode As Sys.Xml.XmlNode,
                                        ByVal sFields As String, ByVal sValues As String) As Boolean
            If oRootNode Is Nothing Then Return False
            Dim asFields() As String = sFields.Split(","c)
            Dim asValues() As String = sValues.Split(","c)
            Dim bResult As Boolean = True
            ' Only direct Row children of the wrapped node are read.
            For Each oRow As Global.System.Xml.XmlNode In oRootNode.oInnerNode.SelectNodes("Row")
                Dim colNames As New List(Of String)
                Dim colValues As New List(Of Object)
                For Each oColumn As Global.System.Xml.XmlNode In oRow.ChildNodes
                    If oColumn.NodeType <> Global.System.Xml.XmlNodeType.Element Then Continue For
                    ' Row columns named in sFields are dropped so the overriding value replaces
                    ' them instead of naming the column twice.
                    If Array.FindIndex(asFields, Function(s) String.Equals(s.Trim(), oColumn.Name, StringComparison.OrdinalIgnoreCase)) >= 0 Then Continue For
                    colNames.Add(oColumn.Name)
                    colValues.Add(mvXmlValue(oColumn))
                Next
                For lIndex As Integer = 0 To asFields.Length - 1
                    If asFields(lIndex).Trim() = "" Then Continue For
                    ' A field without a value at its place in sValues gets the empty string.
                    Dim sValue As String = If(lIndex <= asValues.GetUpperBound(0), asValues(lIndex).Trim(), "")
                    colNames.Add(asFields(lIndex).Trim())
                    If sValue = "$RECORDID$" Then
                        ' Drawn per row, so every inserted row gets its own ID.
                        colValues.Add(RecordID.glGetNextRecordID(oClientInfo, sTable))
                    Else
                        Dim lValue As Integer
                        ' "5" is sent as Integer 5, "abc" as text.
                        If Integer.TryParse(sValue, lValue) Then colValues.Add(lValue) Else colValues.Add(sValue)
                    End If
                Next
                ' Placeholders follow colValues order, which is how DataParams binds them: row
                ' columns Name and Qty plus sFields "ID" with sValues "$RECORDID$" give "INSERT
                ' INTO t(Name,Qty,ID) VALUES (@p0,@p1,@p2)".
                Dim asParams(colNames.Count - 1) As String
                For lIndex As Integer = 0 To colNames.Count - 1
                    asParams(lIndex) = "@p" & lIndex
                Next
                Dim sSQL As String = "INSERT INTO " & sTable & "(" & String.Join(",", colNames) & ") VALUES (" & String.Join(",", asParams) & ")"
                ' Each row is inserted on its own; a row that changes other than one row sets the
                ' result False, but the remaining rows are still inserted.
                If DataParams.glParamExecute(oClientInfo, sSQL, wfEnumDataSources.wfDataSourceDB, colValues.ToArray()) <> 1 Then bResult = False
            Next
            Return bResult
        End Function

        ''' <summary>An INSERT statement of sTable with the current row of rs (as edited), NULLs as NULL.</summary>
        Public Function gsGetInsertStmt(ByVal rs As Recordset, ByVal sTable As String) As String
            ' Columns follow the order of rs.Fields, each value written as a literal by
            ' gsSqlLiteral.
            Dim sFields As String = ""
            Dim sValues As String = ""
            For Each oField As Field In rs.Fields
                ' The comma goes before every field but the first.
                If sFields <> "" Then
                    sFields &= ","
                    sValues &= ","
                End If
                sFields &= oField.Name
                sValues &= DynamicObjectTools.gsSqlLiteral(oField.Value)
            Next
            Return "INSERT INTO " & sTable & "(" & sFields & ") VALUES (" & sValues & ")"
        End Function

        Private Function mvXmlValue(ByVal oColumn As Global.System.Xml.XmlNode) As Object
            Dim sText As String = oColumn.InnerText
            Dim sType As String = ""
            ' A column without a t attribute, or with "s", is returned as text.
            If oColumn.Attributes IsNot Nothing AndAlso oColumn.Attributes("t") IsNot Nothing Then sType = oColumn.Attributes("t").Value
            Select Case sType
                Case "d"
                    ' Malformed text for a d, i or n column makes the parse throw FormatException.
                    Return Date.ParseExact(sText, "yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture)
                Case "i"
                    Return Integer.Parse(sText, CultureInfo.InvariantCulture)
                Case "n"
                    Return Decimal.Parse(sText, NumberStyles.Number, CultureInfo.InvariantCulture)
                Case Else
                    Return sText
            End Select
        End Function

    End Module

End Namespace
