Imports System.Globalization
Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.Main

    ''' <summary>
    ''' Builds the SET list or the field and value lists of a table from an edit form's XML,
    ''' driven by a table definition file:
    ''' &lt;TableDef TableName="tdX"&gt;&lt;Field FieldName="Col" Control="txtCol" DataType="String|Integer|Decimal|Boolean|Date|DateTime"
    ''' Size="50" Required="-1"/&gt;...&lt;/TableDef&gt;.
    ''' A field whose control is not in the posted XML is left out. lRow >= 0 reads the grid row's
    ''' controls (name plus "_R" and the row).
    ''' </summary>
    Public Class TableDefFunctions

        ''' <summary>
        ''' Loads the table definition and the posted form through mbLoad, then parses sXmlOrig
        ''' separately. Each Field is matched to its control, and fields that are absent or
        ''' unchanged are skipped. The remaining values are converted by mbSqlValue and joined as
        ''' "FieldName=literal" with ", ". When nothing changed, the call still returns True with an
        ''' empty sSetList, so callers must not build an UPDATE from "". A required field missing
        ''' from the form is not reported here, unlike in the insert builder.
        ''' </summary>
        Public Shared Function gbBuildUpdateExpression(ByVal oClientInfo As ClientInfo,
                                                       ByVal sXmlOrig As String,
                                                       ByVal sXmlNew As String,
                                                       ByVal sTableDefXmlFile As String,
                                                       ByRef sSetList As String,
                                                       ByRef sMsg As String,
                                                       Optional ByVal bCheckRequired As Boolean = True,
                                                       Optional ByVal lRow As Integer = -1) As Boolean
            Dim oDef As Global.System.Xml.XmlDocument = Nothing
            Dim oNew As Global.System.Xml.XmlDocument = Nothing
            Dim oOrig As Global.System.Xml.XmlDocument = Nothing
            Dim sList As String = ""
            ' Cleared before anything can fail, so a False return leaves "" rather than the
            ' caller's earlier text.
            sSetList = ""
            If Not mbLoad(oClientInfo, sTableDefXmlFile, sXmlNew, oDef, oNew, sMsg) Then Return False
            ' An original that cannot be parsed fails the whole call, even though it is only used
            ' for comparison.
            If Not mbLoadXml(oClientInfo, sXmlOrig, oOrig, sMsg) Then Return False

            ' The SET list follows the order of the Field elements in the definition file.
            For Each oField As Global.System.Xml.XmlElement In oDef.DocumentElement.SelectNodes("Field")
                Dim sControl As String = msControlName(oField, lRow)
                ' "//" searches the whole form document at any depth and takes the first match, so
                ' control names must be unique in the posted XML.
                Dim oNode As Global.System.Xml.XmlNode = oNew.SelectSingleNode("//" & sControl)
                If oNode Is Nothing Then Continue For
                Dim oOrigNode As Global.System.Xml.XmlNode = oOrig.SelectSingleNode("//" & sControl)
                ' An unchanged value is not written again.
                If oOrigNode IsNot Nothing AndAlso oOrigNode.InnerText = oNode.InnerText Then Continue For
                Dim sValue As String = ""
                ' The first bad or missing required value stops the loop, and sMsg names only that
                ' field.
                If Not mbSqlValue(oClientInfo, oField, oNode.InnerText, bCheckRequired, sValue, sMsg) Then Return False
                If sList <> "" Then sList &= ", "
                sList &= oField.GetAttribute("FieldName") & "=" & sValue
            Next
            ' Assigned only after every field converted, so a partly built list is never handed
            ' back.
            sSetList = sList
            Return True
        End Function

        ''' <summary>
        ''' Does the same pass as the update builder but without comparing against an original, so
        ''' every field found on the form is written. sFields and sValues come back as two comma
        ''' lists whose nth entries belong together.
        ''' </summary>
        Public Shared Function gbBuildInsertExpression(ByVal oClientInfo As ClientInfo,
                                                       ByVal sXmlNew As String,
                                                       ByVal sTableDefXmlFile As String,
                                                       ByRef sFields As String,
                                                       ByRef sValues As String,
                                                       ByRef sMsg As String,
                                                       Optional ByVal bCheckRequired As Boolean = True,
                                                       Optional ByVal lRow As Integer = -1) As Boolean
            Dim oDef As Global.System.Xml.XmlDocument = Nothing
            Dim oNew As Global.System.Xml.XmlDocument = Nothing
            Dim sFieldList As String = ""
            Dim sValueList As String = ""
            If Not mbLoad(oClientInfo, sTableDefXmlFile, sXmlNew, oDef, oNew, sMsg) Then Return False

            For Each oField As Global.System.Xml.XmlElement In oDef.DocumentElement.SelectNodes("Field")
                Dim oNode As Global.System.Xml.XmlNode = oNew.SelectSingleNode("//" & msControlName(oField, lRow))
                Dim sValue As String = ""
                ' An absent control means the field is left out of the INSERT, so the table's
                ' default applies.
                If oNode Is Nothing Then
                    ' A required field must be on the form of a new record.
                    If bCheckRequired AndAlso oField.GetAttribute("Required") = "-1" Then
                        sMsg = msRequiredMessage(oClientInfo, oField)
                        Return False
                    End If
                    Continue For
                End If
                If Not mbSqlValue(oClientInfo, oField, oNode.InnerText, bCheckRequired, sValue, sMsg) Then Return False
                ' Both lists get their separator in the same step, which keeps each value aligned
                ' with its field name.
                If sFieldList <> "" Then
                    sFieldList &= ","
                    sValueList &= ","
                End If
                sFieldList &= oField.GetAttribute("FieldName")
                sValueList &= sValue
            Next
            sFields = sFieldList
            sValues = sValueList
            Return True
        End Function

        ''' <summary>
        ''' Without a Control attribute the name is "txt" plus the field name. For example,
        ''' FieldName "Qty" with lRow 2 gives "txtQty_R2", and with lRow -1 it gives "txtQty".
        ''' </summary>
        Private Shared Function msControlName(ByVal oField As Global.System.Xml.XmlElement, ByVal lRow As Integer) As String
            Dim sControl As String = oField.GetAttribute("Control")
            If sControl = "" Then sControl = "txt" & oField.GetAttribute("FieldName")
            If lRow >= 0 Then sControl &= "_R" & lRow
            Return sControl
        End Function

        Private Shared Function msRequiredMessage(ByVal oClientInfo As ClientInfo, ByVal oField As Global.System.Xml.XmlElement) As String
            Return Dictionary.gsTranslate(oClientInfo, "Bitte füllen Sie das Pflichtfeld aus:") & " " & oField.GetAttribute("FieldName")
        End Function

        ''' <summary>
        ''' Any failure to read the definition file is turned into a translated message naming the
        ''' file, and the exception text is dropped. Only after the file loads is the posted form
        ''' parsed.
        ''' </summary>
        Private Shared Function mbLoad(ByVal oClientInfo As ClientInfo, ByVal sFile As String, ByVal sXmlNew As String,
                                       ByRef oDef As Global.System.Xml.XmlDocument, ByRef oNew As Global.System.Xml.XmlDocument,
                                       ByRef sMsg As String) As Boolean
            oDef = New Global.System.Xml.XmlDocument
            Try
                oDef.Load(Sys.FileObjects.FileSystem.gsLocalPath(sFile))
            Catch ex As Exception
                sMsg = Dictionary.gsTranslate(oClientInfo, "Die Tabellendefinition kann nicht gelesen werden:") & " " & sFile
                Return False
            End Try
            Return mbLoadXml(oClientInfo, sXmlNew, oNew, sMsg)
        End Function

        ''' <summary>
        ''' Unlike the definition loader, the parser's own message is appended, so the user sees
        ''' where the form XML is malformed.
        ''' </summary>
        Private Shared Function mbLoadXml(ByVal oClientInfo As ClientInfo, ByVal sXml As String,
                                          ByRef oDoc As Global.System.Xml.XmlDocument, ByRef sMsg As String) As Boolean
            oDoc = New Global.System.Xml.XmlDocument
            Try
                oDoc.LoadXml(sXml)
            Catch ex As Exception
                sMsg = Dictionary.gsTranslate(oClientInfo, "Die Formulardaten sind fehlerhaft.") & " " & ex.Message
                Return False
            End Try
            Return True
        End Function

        ''' <summary>Turns a form text into the SQL literal of the field's type; empty means NULL.</summary>
        Private Shared Function mbSqlValue(ByVal oClientInfo As ClientInfo, ByVal oField As Global.System.Xml.XmlElement,
                                           ByVal sText As String, ByVal bCheckRequired As Boolean,
                                           ByRef sValue As String, ByRef sMsg As String) As Boolean
            ' A field with no DataType gets "", which falls through to Case Else and is handled as
            ' text.
            Dim sType As String = oField.GetAttribute("DataType")
            ' Surrounding spaces are removed before the emptiness test and the length check, so "
            ' " counts as empty.
            sText = sText.Trim()
            ' Boolean is excluded because an empty check box must still become "0" in the Boolean
            ' case rather than NULL.
            If sText = "" AndAlso sType <> "Boolean" Then
                If bCheckRequired AndAlso oField.GetAttribute("Required") = "-1" Then
                    sMsg = msRequiredMessage(oClientInfo, oField)
                    Return False
                End If
                ' An empty String or untyped field becomes '' and an empty number or date becomes
                ' NULL. Nullable="-1" turns the '' case into NULL as well.
                sValue = If(sType = "String" OrElse sType = "", "''", "NULL")
                If oField.GetAttribute("Nullable") = "-1" Then sValue = "NULL"
                Return True
            End If
            Select Case sType
                Case "Integer"
                    Dim lValue As Integer
                    ' Integer.TryParse reads with the current culture and rejects out-of-range
                    ' text such as "3000000000". The literal is written in invariant form.
                    If Not Integer.TryParse(sText, lValue) Then Return mbBadValue(oClientInfo, oField, sText, sMsg)
                    sValue = lValue.ToString(CultureInfo.InvariantCulture)
                Case "Decimal"
                    Dim cValue As Decimal
                    If Not gbParseDecimal(sText, cValue) Then Return mbBadValue(oClientInfo, oField, sText, sMsg)
                    sValue = cValue.ToString(CultureInfo.InvariantCulture)
                Case "Boolean"
                    ' Check boxes post -1/0 (or true/false); the tables keep -1/0.
                    sValue = If(sText = "-1" OrElse sText = "1" OrElse String.Equals(sText, "true", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(sText, "on", StringComparison.OrdinalIgnoreCase), "-1", "0")
                Case "Date", "DateTime"
                    Dim dtValue As Date
                    ' German day-first parsing is tried first, so ambiguous numeric dates read day
                    ' before month. The invariant culture is only a fallback for text the German
                    ' culture rejects.
                    If Not Date.TryParse(sText, CultureInfo.GetCultureInfo("de-DE"), DateTimeStyles.None, dtValue) AndAlso
                       Not Date.TryParse(sText, CultureInfo.InvariantCulture, DateTimeStyles.None, dtValue) Then
                        Return mbBadValue(oClientInfo, oField, sText, sMsg)
                    End If
                    ' For "Date" the time part is cut off before formatting.
                    sValue = If(sType = "Date", DataTools.gsDate2Sql(dtValue.Date), DataTools.gsDateTime2Sql(dtValue))
                Case Else
                    Dim lSize As Integer
                    ' The length limit applies only to text fields. A missing, non-numeric or zero
                    ' Size means no limit, and the length is counted after trimming.
                    If Integer.TryParse(oField.GetAttribute("Size"), lSize) AndAlso lSize > 0 AndAlso sText.Length > lSize Then
                        sMsg = Dictionary.gsTranslate(oClientInfo, "Der Text ist zu lang für das Feld") & " " & oField.GetAttribute("FieldName") & " (" & lSize & ")"
                        Return False
                    End If
                    sValue = DataTools.gsStr2Sql(sText)
            End Select
            Return True
        End Function

        Private Shared Function mbBadValue(ByVal oClientInfo As ClientInfo, ByVal oField As Global.System.Xml.XmlElement,
                                           ByVal sText As String, ByRef sMsg As String) As Boolean
            sMsg = Dictionary.gsTranslate(oClientInfo, "Ungültiger Wert für das Feld") & " " & oField.GetAttribute("FieldName") & ": " & sText
            Return False
        End Function

        ''' <summary>Reads a number as the forms send it, with a point or a comma as the decimal separator.</summary>
        Friend Shared Function gbParseDecimal(ByVal sText As String, ByRef cValue As Decimal) As Boolean
            sText = sText.Trim()
            ' A comma is taken as the decimal separator only when the text has no point. So "1,5"
            ' reads as 1.5 and "1,234" as 1.234, while "1,234.5" keeps its comma and reads as
            ' 1234.5 because NumberStyles.Number allows the invariant thousands separator.
            If sText.Contains(",") AndAlso Not sText.Contains(".") Then sText = sText.Replace(",", ".")
            Return Decimal.TryParse(sText, NumberStyles.Number, CultureInfo.InvariantCulture, cValue)
        End Function

    End Class

End Namespace
