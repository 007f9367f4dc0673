Imports System.Globalization
Imports dorrador.Sys.Tools

Namespace Global.dorrador.Sys.Data

    ''' <summary>Moves values between DynamicObjects, recordset rows, XML and SQL lists.</summary>
    Public Module DynamicObjectTools

        ''' <summary>
        ''' Copies the current row's columns into properties (NULL as Nothing). Of two columns with
        ''' the same name (SELECT * over a join) the first non-NULL value is kept.
        ''' </summary>
        Public Function gbInit(ByVal oDynamicObject As DynamicObject, ByVal rs As Recordset) As Boolean
            ' With no current row the object is left untouched. The recordset's position is never
            ' moved here.
            If rs Is Nothing OrElse rs.EOF Then Return False
            Dim colSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each oField As Field In rs.Fields
                Dim vValue As Object = oField.Value
                ' DBNull becomes Nothing, so a NULL column leaves its property holding Nothing;
                ' the duplicate rule below depends on that.
                If vValue IsNot Nothing AndAlso TypeOf vValue Is DBNull Then vValue = Nothing
                ' The set compares names case-insensitively, like the recordset does. The first
                ' column of a name always writes; a later column of that name only fills a
                ' property that is still Nothing. So columns ID=NULL, ID=7 give 7, and ID=5, ID=7
                ' keep 5.
                If colSet.Add(oField.Name) Then
                    oDynamicObject.Prop(oField.Name) = vValue
                ElseIf oDynamicObject.vntProp(oField.Name) Is Nothing Then
                    oDynamicObject.Prop(oField.Name) = vValue
                End If
            Next
            Return True
        End Function

        ''' <summary>The child elements of the XML's root become properties holding their text.</summary>
        Public Function gbInit(ByVal oDynamicObject As DynamicObject, ByVal sXml As String) As Boolean
            Dim oDoc As New Global.System.Xml.XmlDocument
            Try
                ' Malformed XML returns False and leaves the object unchanged.
                oDoc.LoadXml(sXml)
            Catch ex As Global.System.Xml.XmlException
                Return False
            End Try
            ' Only direct children of the root are read. InnerText flattens nested markup into one
            ' string, and non-element nodes are skipped. For example,
            ' <R><Name>A</Name><Qty>3</Qty></R> sets Name="A" and Qty="3", both as strings.
            For Each oNode As Global.System.Xml.XmlNode In oDoc.DocumentElement.ChildNodes
                If oNode.NodeType = Global.System.Xml.XmlNodeType.Element Then oDynamicObject.Prop(oNode.Name) = oNode.InnerText
            Next
            Return True
        End Function

        ''' <summary>
        ''' Appends the columns of rs that the object has as properties (except sExcludeField, a
        ''' ";"- or ","-list) and their SQL literals to sFields and sValues.
        ''' </summary>
        Public Function gbBuildInsertExpression(ByVal oClientInfo As ClientInfo, ByVal oDynamicObject As DynamicObject, ByVal rs As Recordset,
                                                Optional ByVal sExcludeField As String = "", Optional ByRef sFields As String = "", Optional ByRef sValues As String = "") As Boolean
            For Each oField As Field In rs.Fields
                ' The recordset's columns decide which properties are used and in what order;
                ' properties without a matching column are ignored.
                If mbExcluded(oField.Name, sExcludeField) OrElse Not oDynamicObject.bPropExists(oField.Name) Then Continue For
                ' sFields may arrive already filled by the caller. A column already listed there
                ' is not added again, so repeated calls only append new columns.
                If (sFields & "") <> "" AndAlso mbListed(oField.Name, sFields) Then Continue For
                ' sFields and sValues grow in step, so the nth column name always lines up with
                ' the nth literal.
                If (sFields & "") <> "" Then
                    sFields &= ","
                    sValues &= ","
                End If
                sFields &= oField.Name
                ' The literal comes from gsSqlLiteral: for example, 3 gives 3, True gives -1, and
                ' an unset date gives NULL.
                sValues &= gsSqlLiteral(oDynamicObject.vntProp(oField.Name))
            Next
            Return True
        End Function

        ''' <summary>
        ''' The SET list of the columns of rs whose property value differs from the row's value;
        ''' "" when nothing changed.
        ''' </summary>
        Public Function gbBuildUpdateExpression(ByVal oClientInfo As ClientInfo, ByVal oDynamicObject As DynamicObject, ByVal rs As Recordset,
                                                Optional ByVal sExcludeField As String = "", Optional ByRef sSetList As String = "") As Boolean
            Dim sList As String = ""
            ' On an empty recordset there is no old value to compare, and reading Value at EOF
            ' would throw. In that case every eligible column goes into the list.
            Dim bRow As Boolean = Not rs.EOF
            For Each oField As Field In rs.Fields
                If mbExcluded(oField.Name, sExcludeField) OrElse Not oDynamicObject.bPropExists(oField.Name) Then Continue For
                Dim vNew As Object = oDynamicObject.vntProp(oField.Name)
                ' mbSameValue compares loosely, so 5 against "5.0", or NULL against Date.MinValue,
                ' counts as unchanged and is left out.
                If bRow AndAlso mbSameValue(oField.Value, vNew) Then Continue For
                If sList <> "" Then sList &= ","
                sList &= oField.Name & "=" & gsSqlLiteral(vNew)
            Next
            ' sSetList is replaced, not appended to, unlike the insert builder's outputs.
            sSetList = sList
            Return True
        End Function

        ''' <summary>The properties as &lt;Values&gt;&lt;Name&gt;text&lt;/Name&gt;...&lt;/Values&gt;; DynamicObject values are nested the same way.</summary>
        Public Function gsXml(ByVal oDynamicObject As DynamicObject) As String
            Dim oXml As New Global.System.Text.StringBuilder("<Values>")
            For Each oProp As DynamicObjectProperty In oDynamicObject
                Dim vValue As Object = oProp.vntValue
                oXml.Append("<").Append(oProp.sName).Append(">")
                ' A nested object writes its own Values element inside the property element, for
                ' example <Addr><Values><City>X</City></Values></Addr>.
                If TypeOf vValue Is DynamicObject Then
                    oXml.Append(gsXml(DirectCast(vValue, DynamicObject)))
                ElseIf vValue IsNot Nothing AndAlso Not TypeOf vValue Is DBNull Then
                    Dim sText As String
                    If TypeOf vValue Is Date Then
                        ' The invariant pattern keeps the output independent of the server culture
                        ' and matches the date format of DataTools' record XML.
                        sText = CDate(vValue).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                    Else
                        sText = Convert.ToString(vValue, CultureInfo.InvariantCulture)
                    End If
                    ' Only the value text is escaped; property names go into the tags as they
                    ' stand.
                    oXml.Append(Global.System.Security.SecurityElement.Escape(sText))
                End If
                oXml.Append("</").Append(oProp.sName).Append(">")
            Next
            oXml.Append("</Values>")
            Return oXml.ToString()
        End Function

        ''' <summary>A value as SQL literal: NULL for Nothing/DBNull/no date, -1/0 for Booleans.</summary>
        Public Function gsSqlLiteral(ByVal vValue As Object) As String
            If vValue Is Nothing OrElse TypeOf vValue Is DBNull Then Return "NULL"
            If TypeOf vValue Is Date Then
                ' Date.MinValue is what Field.dtValue returns for NULL, so an unset date is stored
                ' as NULL again.
                If CDate(vValue) = Date.MinValue Then Return "NULL"
                Return DataTools.gsDateTime2Sql(CDate(vValue))
            End If
            If TypeOf vValue Is Boolean Then Return If(CBool(vValue), "-1", "0")
            If TypeOf vValue Is Integer OrElse TypeOf vValue Is Long OrElse TypeOf vValue Is Short OrElse TypeOf vValue Is Byte OrElse
               TypeOf vValue Is Decimal OrElse TypeOf vValue Is Double OrElse TypeOf vValue Is Single Then
                ' Invariant culture keeps the decimal point, so 1234.5 gives 1234.5 rather than
                ' 1234,5.
                Return Convert.ToString(vValue, CultureInfo.InvariantCulture)
            End If
            If TypeOf vValue Is DynamicObject Then Return "NULL"
            ' Strings and every type not handled above go through CStr and gsStr2Sql.
            Return DataTools.gsStr2Sql(CStr(vValue))
        End Function

        Private Function mbSameValue(ByVal vOld As Object, ByVal vNew As Object) As Boolean
            Dim bOldNull As Boolean = vOld Is Nothing OrElse TypeOf vOld Is DBNull
            ' Only the new side treats Date.MinValue as NULL, which matches gsSqlLiteral writing
            ' it as NULL.
            Dim bNewNull As Boolean = vNew Is Nothing OrElse TypeOf vNew Is DBNull OrElse (TypeOf vNew Is Date AndAlso CDate(vNew) = Date.MinValue)
            ' If either side is null, they are equal only when both are.
            If bOldNull OrElse bNewNull Then Return bOldNull = bNewNull
            ' gdtCDate lets a date stored as text compare equal to a Date value.
            If TypeOf vOld Is Date OrElse TypeOf vNew Is Date Then
                Return DataTypeFunctions.gdtCDate(vOld) = DataTypeFunctions.gdtCDate(vNew)
            End If
            Dim cOld, cNew As Decimal
            ' When both sides parse as decimals they compare numerically, so 1 against 1.00, or 3
            ' against "3", is unchanged.
            If Decimal.TryParse(Convert.ToString(vOld, CultureInfo.InvariantCulture), NumberStyles.Any, CultureInfo.InvariantCulture, cOld) AndAlso
               Decimal.TryParse(Convert.ToString(vNew, CultureInfo.InvariantCulture), NumberStyles.Any, CultureInfo.InvariantCulture, cNew) Then
                Return cOld = cNew
            End If
            ' This is reached, for example, with old -1 and new True: True does not parse as a
            ' decimal, so it is compared through gbCBool.
            If TypeOf vNew Is Boolean Then Return DataTypeFunctions.gbCBool(vOld) = CBool(vNew)
            ' The last resort is a case-sensitive comparison of the text forms.
            Return Convert.ToString(vOld, CultureInfo.InvariantCulture) = Convert.ToString(vNew, CultureInfo.InvariantCulture)
        End Function

        Private Function mbExcluded(ByVal sName As String, ByVal sExcludeField As String) As Boolean
            If sExcludeField Is Nothing OrElse sExcludeField = "" Then Return False
            Return mbListed(sName, sExcludeField)
        End Function

        Private Function mbListed(ByVal sName As String, ByVal sList As String) As Boolean
            ' The list may mix commas and semicolons, and items are trimmed and compared
            ' case-insensitively. So "ID; Created" matches id and created.
            For Each sItem As String In sList.Split(New Char() {","c, ";"c})
                If String.Equals(sItem.Trim(), sName, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function


        ''' <summary>
        ''' The column and value lists of an INSERT from a form's XML and a table definition file
        ''' (Sys.Main.TableDefFunctions.gbBuildInsertExpression).
        ''' </summary>
        Public Function gbBuildInsertExpression(ByVal oClientInfo As ClientInfo, ByVal sXml As String, ByVal sTableDefXmlFile As String, ByRef sFields As String, ByRef sValues As String, ByRef sMsg As String, ByVal bCheckRequired As Boolean, ByVal lRow As Integer) As Boolean
            ' Arguments, ByRef outputs and result pass through unchanged.
            Return Sys.Main.TableDefFunctions.gbBuildInsertExpression(oClientInfo, sXml, sTableDefXmlFile, sFields, sValues, sMsg, bCheckRequired, lRow)
        End Function

        ''' <summary>The same without a client (texts of the system database).</summary>
        Public Function gbBuildInsertExpression(ByVal sXml As String, ByVal sTableDefXmlFile As String, ByRef sFields As String, ByRef sValues As String, ByRef sMsg As String, Optional ByVal bCheckRequired As Boolean = True, Optional ByVal lRow As Integer = -1) As Boolean
            ' Nothing is passed as the client. By default required fields are checked and lRow is
            ' -1.
            Return Sys.Main.TableDefFunctions.gbBuildInsertExpression(Nothing, sXml, sTableDefXmlFile, sFields, sValues, sMsg, bCheckRequired, lRow)
        End Function

    End Module

End Namespace
