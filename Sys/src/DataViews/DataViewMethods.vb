Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Namespace Global.dorrador.Sys.DataViews

    ''' <summary>Reads the rows of a data view: builds its SELECT from tables, fields, clauses and order.</summary>
    Public Class DataViewMethods

        ''' <summary>
        ''' Maps a view to its table name, not its view name. For example, view Cust with table
        ''' tbCustomer and field Name gives "tbCustomer.Name".
        ''' </summary>
        Private Shared Function msColumn(ByVal oDataView As DataView, ByVal sView As String, ByVal sField As String) As String
            Return oDataView.oTable(sView).sTableName & "." & sField
        End Function

        ''' <summary>
        ''' Lists the PK columns of all tables first, then the fields in the order they were added,
        ''' comma-separated without a leading comma.
        ''' </summary>
        Public Shared Function gsGetDBFields(ByVal oDataView As DataView) As String
            Dim sFields As String = ""
            For Each oTable As DataViewTable In oDataView.DataViewTables
                If oTable.sPKField <> "" Then sFields &= If(sFields = "", "", ", ") & oTable.sTableName & "." & oTable.sPKField & " AS PK_" & oTable.sDataViewName
            Next
            For Each oField As DataViewField In oDataView.DataViewFields
                sFields &= If(sFields = "", "", ", ") & msColumn(oDataView, oField.sDataViewName, oField.sFieldName) & " AS " & oField.sNameRecordSet
            Next
            Return sFields
        End Function

        ''' <summary>
        ''' The main view must be in DataViewTables or oTable throws. LEFT JOIN keeps main rows that
        ''' have no match in a referenced table.
        ''' </summary>
        Public Shared Function gsGetDBTables(ByVal oDataView As DataView) As String
            Dim sTables As String = oDataView.oTable(oDataView.sMainViewName).sTableName
            For Each oReference As DataViewReference In oDataView.DataViewReferences
                Dim oTable As DataViewTable = oDataView.oTable(oReference.sReferenceViewName)
                Dim sOn As String = oTable.sJoinClause
                ' The parentheses keep an OR inside either condition from escaping. For example,
                ' "a=b OR c=d" and "x=1" give "(a=b OR c=d) AND (x=1)".
                If oReference.sAdditionalClause <> "" Then sOn = "(" & sOn & ") AND (" & oReference.sAdditionalClause & ")"
                sTables &= " LEFT JOIN " & oTable.sTableName & " ON " & sOn
            Next
            Return sTables
        End Function

        ''' <summary>The WHERE clause; the compare values go into colValues and are named @p0, @p1, ...</summary>
        Public Shared Function gsGetDBClause(ByVal oDataView As DataView, ByVal colValues As List(Of Object)) As String
            Dim sAnd As String = ""
            Dim sOr As String = ""
            ' Parameter numbers come from colValues.Count, so each name matches its value's index,
            ' also when the caller passes a list that is not empty.
            For Each oClause As DataClause In oDataView.DataViewClauses
                If Not oDataView.DataViewTables.bItemExists(oClause.sDataViewName) Then Continue For
                Dim sColumn As String = msColumn(oDataView, oClause.sDataViewName, oClause.sFieldName)
                Dim sPart As String
                ' BETWEEN takes precedence: values "1" and "5" on a Number field with an empty
                ' list become "@p0 AND @p1", with both values converted to doubles by msValue.
                If oClause.sCompareValue2 <> "" Then
                    sPart = sColumn & " BETWEEN @p" & colValues.Count & " AND @p" & (colValues.Count + 1)
                    colValues.Add(msValue(oClause, oClause.sCompareValue))
                    colValues.Add(msValue(oClause, oClause.sCompareValue2))
                ElseIf oClause.lFieldType = PublicEnums.wfEnumFieldTypes.String_Type Then
                    Dim sValue As String = oClause.sCompareValue
                    ' Contains gives "%v%"; any other compare type becomes a prefix match unless
                    ' the value already has a wildcard. For example, "Mei" becomes "Mei%", while
                    ' "M%r" stays as it is.
                    If oClause.lCompareType = PublicEnums.wfEnumCompareTypes.Contains Then sValue = "%" & sValue & "%" Else If Not sValue.Contains("%") Then sValue &= "%"
                    sPart = sColumn & " LIKE @p" & colValues.Count
                    colValues.Add(sValue)
                Else
                    sPart = sColumn & " = @p" & colValues.Count
                    colValues.Add(msValue(oClause, oClause.sCompareValue))
                End If
                If oClause.lConcatMode = PublicEnums.wfEnumConcatTypes.OR_Type Then
                    sOr &= If(sOr = "", "", " OR ") & sPart
                Else
                    sAnd &= If(sAnd = "", "", " AND ") & sPart
                End If
            Next
            ' The view comes only from the "View." prefix of sFieldName; the clause's
            ' sDataViewName is ignored. Values are sent as strings regardless of field type.
            For Each oField As DataClause In oDataView.colAdditionalFields
                Dim sView As String = oDataView.sMainViewName
                Dim sField As String = oField.sFieldName
                If sField.Contains(".") Then
                    sView = sField.Substring(0, sField.IndexOf("."c))
                    sField = sField.Substring(sField.IndexOf("."c) + 1)
                End If
                If Not oDataView.DataViewTables.bItemExists(sView) Then Continue For
                Dim bContains As Boolean = (oField.lCompareType = PublicEnums.wfEnumCompareTypes.Contains)
                sAnd &= If(sAnd = "", "", " AND ") & msColumn(oDataView, sView, sField) & If(bContains, " LIKE @p", " = @p") & colValues.Count
                colValues.Add(If(bContains, "%" & oField.sCompareValue & "%", oField.sCompareValue))
            Next
            For Each sClause As String In oDataView.colAdditionalClauses
                sAnd &= If(sAnd = "", "", " AND ") & "(" & sClause & ")"
            Next
            ' The result has the shape "a AND b AND (free) AND (x OR y)": the OR group is appended
            ' last and in parentheses.
            If sOr <> "" Then sAnd &= If(sAnd = "", "", " AND ") & "(" & sOr & ")"
            ' "1=1" keeps the WHERE that gbGetDataViewData always writes valid when there are no
            ' conditions.
            If sAnd = "" Then sAnd = "1=1"
            Return sAnd
        End Function

        ''' <summary>
        ''' Converts by field type: dates through gdtCDate, numbers and booleans through gdCDbl, and
        ''' everything else stays a string.
        ''' </summary>
        Private Shared Function msValue(ByVal oClause As DataClause, ByVal sValue As String) As Object
            Select Case oClause.lFieldType
                Case PublicEnums.wfEnumFieldTypes.Date_Type
                    Return DataTypeFunctions.gdtCDate(sValue)
                Case PublicEnums.wfEnumFieldTypes.Number_Type, PublicEnums.wfEnumFieldTypes.Boolean_Type
                    Return DataTypeFunctions.gdCDbl(sValue)
                Case Else
                    Return sValue
            End Select
        End Function

        ''' <summary>
        ''' For example, "Orders.Date DESC; Name" gives "tbOrders.Date DESC, tbMain.Name". Items
        ''' whose view is unknown are dropped without error.
        ''' </summary>
        Public Shared Function gsGetDBOrder(ByVal oDataView As DataView) As String
            Dim sOrder As String = ""
            For Each sItem As String In (If(oDataView.sOrderField, "")).Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                Dim sField As String = sItem.Trim()
                Dim sDirection As String = ""
                If sField.EndsWith(" DESC", StringComparison.OrdinalIgnoreCase) Then
                    sDirection = " DESC"
                    ' 5 is the length of " DESC"; only this uppercase-insensitive suffix is
                    ' recognised as a direction.
                    sField = sField.Substring(0, sField.Length - 5).Trim()
                End If
                Dim sView As String = oDataView.sMainViewName
                If sField.Contains(".") Then
                    sView = sField.Substring(0, sField.IndexOf("."c))
                    sField = sField.Substring(sField.IndexOf("."c) + 1)
                End If
                If oDataView.DataViewTables.bItemExists(sView) Then sOrder &= If(sOrder = "", "", ", ") & msColumn(oDataView, sView, sField) & sDirection
            Next
            Return sOrder
        End Function

        ''' <summary>Fills oDataView.rsData with the rows of the current page (lPageSize 0 = all rows).</summary>
        Public Shared Function gbGetDataViewData(ByVal oClientInfo As ClientInfo, ByVal oDataView As DataView) As Boolean
            Dim colValues As New List(Of Object)
            Dim sSql As String = "SELECT " & gsGetDBFields(oDataView) & " FROM " & gsGetDBTables(oDataView) & " WHERE " & gsGetDBClause(oDataView, colValues)
            Dim sOrder As String = gsGetDBOrder(oDataView)
            ' The fallback order on the main PK gives OFFSET/FETCH the ORDER BY it requires and
            ' keeps the pages in a fixed order.
            If sOrder = "" Then sOrder = oDataView.oTable(oDataView.sMainViewName).sTableName & "." & oDataView.oTable(oDataView.sMainViewName).sPKField
            sSql &= " ORDER BY " & sOrder
            If oDataView.lPageSize > 0 Then
                ' A page below 1 is treated as 1. For example, page 3 with size 20 gives "OFFSET
                ' 40 ROWS FETCH NEXT 20 ROWS ONLY".
                sSql &= " OFFSET " & CStr((Math.Max(oDataView.lPage, 1) - 1) * oDataView.lPageSize) & " ROWS FETCH NEXT " & CStr(oDataView.lPageSize) & " ROWS ONLY"
            End If
            ' The values are passed in the order that gsGetDBClause numbered them @p0, @p1, and so
            ' on. The method returns True whether or not any rows came back.
            oDataView.rsData = DataParams.grsGetParamRecordset(oClientInfo, sSql, PublicEnums.wfEnumDataSources.wfDataSourceDB, colValues.ToArray())
            Return True
        End Function

    End Class

End Namespace
