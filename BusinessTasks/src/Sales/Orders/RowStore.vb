Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Namespace Global.dorrador.BusinessTasks.Sales.Orders

    ''' <summary>Reads and writes order rows: a row's columns are the properties of a member object.</summary>
    Friend Module RowStore

        ''' <summary>The rows of sTable whose sKeyColumn is lKey.</summary>
        Public Function grsSelect(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sKeyColumn As String, ByVal lKey As Integer, ByVal sOrderBy As String) As Recordset
            ' Table, key column and order clause go into the SQL text as given; only lKey is
            ' bound, as @p0, and ORDER BY is added only when sOrderBy is not empty.
            Return DataParams.grsGetParamRecordset(oClientInfo, "SELECT * FROM " & sTable & " WHERE " & sKeyColumn & "=@p0" & If(sOrderBy <> "", " ORDER BY " & sOrderBy, ""), glDataSourceCustomer, lKey)
        End Function

        ''' <summary>Copies the current row into oMember (NULL as Nothing).</summary>
        Public Sub gReadRow(ByVal rs As Recordset, ByVal oMember As DynamicObject)
            ' Every column of the current row is written, so a property left from an earlier row
            ' is overwritten; properties that are not columns stay as they were.
            For Each oField As Field In rs.Fields
                Dim vntValue As Object = oField.Value
                oMember.Prop(oField.Name) = If(TypeOf vntValue Is DBNull, Nothing, vntValue)
            Next
        End Sub

        ''' <summary>
        ''' Deletes every row of sTable whose sKeyColumn equals lKey and returns what glParamExecute
        ''' returns for that statement.
        ''' </summary>
        Public Function glDelete(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sKeyColumn As String, ByVal lKey As Integer) As Integer
            Return DataParams.glParamExecute(oClientInfo, "DELETE FROM " & sTable & " WHERE " & sKeyColumn & "=@p0", glDataSourceCustomer, lKey)
        End Function

        ''' <summary>Inserts the properties of oMember that are columns of sTable ("" or no date into a date column as NULL).</summary>
        Public Sub gInsert(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal oMember As DynamicObject)
            ' The WHERE 0=1 query returns no rows, only the table's columns and their types, which
            ' decide below what is inserted.
            Dim rs As Recordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM " & sTable & " WHERE 0=1")
            Dim colNames As New List(Of String)
            Dim colValues As New List(Of Object)
            For Each oField As Field In rs.Fields
                ' Properties that are not columns are skipped, and columns without a property are
                ' left out of the INSERT.
                If oMember.bPropExists(oField.Name) Then
                    Dim vntValue As Object = oMember.vntProp(oField.Name)
                    If oField.Type = DataTypeFunctions.wfEnumDataTypes.wfDate OrElse oField.Type = DataTypeFunctions.wfEnumDataTypes.wfDateTime Then
                        ' A value that gbDate rejects becomes Nothing, so only real dates reach a
                        ' date column.
                        If Not DataTypeFunctions.gbDate(vntValue) Then vntValue = Nothing Else vntValue = DataTypeFunctions.gdtCDate(vntValue)
                    End If
                    colNames.Add(oField.Name)
                    colValues.Add(vntValue)
                End If
            Next
            ' Placeholders follow the column order: with columns OrderID and PosNo they are @p0
            ' and @p1, matching colValues index by index.
            Dim asParams(colNames.Count - 1) As String
            For i As Integer = 0 To colNames.Count - 1
                asParams(i) = "@p" & i
            Next
            DataParams.glParamExecute(oClientInfo, "INSERT INTO " & sTable & " (" & String.Join(", ", colNames) & ") VALUES (" & String.Join(", ", asParams) & ")", glDataSourceCustomer, colValues.ToArray())
        End Sub

    End Module

End Namespace
