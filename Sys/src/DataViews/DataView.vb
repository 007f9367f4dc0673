Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Namespace Global.dorrador.Sys.DataViews

    ''' <summary>
    ''' A data view: the rows of a user data view (tdUserDataViews: its main table view and fields)
    ''' over the table views of tsDataViewTables (table, key, entity, CMS permission flag, join to the
    ''' main view) and their fields (tsDataViewFields), filtered by clauses and read page by page.
    ''' Columns of rsData are named View_Field, the key of each table view PK_View.
    ''' </summary>
    Public Class DataView
        ''' <summary>
        ''' Set by bInit; the other members read only sMainViewName, not this id.
        ''' </summary>
        Public lUserDataViewID As Integer
        Public sMainViewName As String = ""
        Public sDataViewLanguage As String = ""
        Public sOrderField As String = ""
        Public lPage As Integer = 1
        Public lPageSize As Integer = 0
        ''' <summary>
        ''' Keyed by view name through bInit; oTable and every bItemExists check in DataViewMethods
        ''' look views up here, so a view missing from this collection drops its fields, clauses and
        ''' order items.
        ''' </summary>
        Public DataViewTables As New Collection
        ''' <summary>
        ''' Keyed by sNameRecordSet (View_Field), which is also the column alias in rsData, so a
        ''' field can be added only once.
        ''' </summary>
        Public DataViewFields As New Collection
        ''' <summary>
        ''' Holds DataClause items that gsGetDBClause turns into parameterised conditions; a clause
        ''' whose view is not in DataViewTables is skipped there.
        ''' </summary>
        Public DataViewClauses As New Collection
        ''' <summary>
        ''' Keyed by view name; each entry becomes one LEFT JOIN in gsGetDBTables, in insertion
        ''' order.
        ''' </summary>
        Public DataViewReferences As New Collection
        ''' <summary>Free clauses (already SQL) added by the caller.</summary>
        Public colAdditionalClauses As New List(Of String)
        ''' <summary>The additional clause fields (View.Field compared with the value by its compare type), sent as parameters.</summary>
        Public colAdditionalFields As New List(Of DataClause)
        Public oUserMembers As New DynamicObject
        ''' <summary>
        ''' Replaced as a whole by gbGetDataViewData, so any reference held to the old recordset
        ''' keeps the old rows.
        ''' </summary>
        Public rsData As New Recordset

        ''' <summary>
        ''' Must run before the other methods, since bAddDataFields, gsGetDBTables and the clause
        ''' builders all depend on DataViewTables and sMainViewName being filled here.
        ''' </summary>
        Public Function bInit(ByVal oClientInfo As ClientInfo, ByVal lUserDataViewID As Integer) As Boolean
            Dim rs As Recordset
            Me.lUserDataViewID = lUserDataViewID
            ' An empty name means no matching user data view; bInit then returns False before the
            ' collections are touched.
            sMainViewName = CStr(DataParams.gvntGetParamValue(oClientInfo, "SELECT DataViewName FROM tdUserDataViews WHERE UserDataViewID=@p0", PublicEnums.wfEnumDataSources.wfDataSourceDB, "", lUserDataViewID))
            If sMainViewName = "" Then Return False
            ' Returns the main view's own row (DataViewName match) plus every view whose
            ' JoinViewName is the main view, so only views joined directly to the main view are
            ' loaded.
            rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT * FROM tsDataViewTables WHERE DataViewName=@p0 OR JoinViewName=@p0", PublicEnums.wfEnumDataSources.wfDataSourceDB, sMainViewName)
            Do While Not rs.EOF
                Dim oTable As New DataViewTable
                oTable.sDataViewName = rs("DataViewName").sValue
                oTable.sTableName = rs("TableName").sValue
                oTable.sPKField = rs("PKField").sValue
                oTable.lEntityID = rs("EntityID").lValue
                ' Any non-zero stored value counts as true.
                oTable.bCMSPermissions = rs("CMSPermissions").lValue <> 0
                oTable.sJoinClause = rs("JoinClause").sValue
                ' Only the first row per view name is kept in DataViewTables.
                If Not DataViewTables.bItemExists(oTable.sDataViewName) Then DataViewTables.Add(oTable, oTable.sDataViewName)
                ' Every loaded view other than the main one becomes a reference, which
                ' gsGetDBTables turns into a LEFT JOIN on that view's sJoinClause.
                If oTable.sDataViewName <> sMainViewName Then
                    Dim oReference As New DataViewReference
                    oReference.sReferenceViewName = oTable.sDataViewName
                    DataViewReferences.Add(oReference, oTable.sDataViewName)
                End If
                rs.MoveNext()
            Loop
            rs.Close()
            Return True
        End Function

        ''' <summary>Adds the fields "View.Field;View.Field" (a field without view belongs to the main view).</summary>
        Public Function bAddDataFields(ByVal oClientInfo As ClientInfo, ByVal sFields As String) As Boolean
            ' Both ";" and "," separate items and empty items are dropped; Nothing is treated as
            ' "". For example, "Orders.Total;Name" gives the pairs (Orders, Total) and (main view,
            ' Name).
            For Each sItem As String In (If(sFields, "")).Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                Dim sView As String = sMainViewName
                Dim sField As String = sItem.Trim()
                ' Only the first dot splits, so "A.B.C" becomes view A with field "B.C".
                If sField.Contains(".") Then
                    sView = sField.Substring(0, sField.IndexOf("."c))
                    sField = sField.Substring(sField.IndexOf("."c) + 1)
                End If
                ' Unknown views and repeated fields are skipped silently rather than failing, so
                ' the method still returns True when nothing was added.
                If Not DataViewTables.bItemExists(sView) OrElse DataViewFields.bItemExists(sView & "_" & sField) Then Continue For
                Dim oField As New DataViewField
                oField.sDataViewName = sView
                oField.sFieldName = sField
                oField.sNameRecordSet = sView & "_" & sField
                Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT FieldType, ResetValue FROM tsDataViewFields WHERE DataViewName=@p0 AND FieldName=@p1", PublicEnums.wfEnumDataSources.wfDataSourceDB, sView, sField)
                ' With no metadata row the field keeps its defaults: String_Type and a reset value
                ' of "".
                If Not rs.EOF Then
                    oField.lFieldType = CType(rs("FieldType").lValue, PublicEnums.wfEnumFieldTypes)
                    oField.vntResetValue = rs("ResetValue").sValue
                End If
                rs.Close()
                DataViewFields.Add(oField, oField.sNameRecordSet)
            Next
            Return True
        End Function

        ''' <summary>Restricts the rows to View.Field = value (compare type Equal) or View.Field containing the value (Contains).</summary>
        Public Function bAddAdditionalClauseField(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sValue As String, ByVal lCompareType As Integer) As Boolean
            ' Nothing is checked here; gsGetDBClause resolves "View.Field" later and drops the
            ' entry if the view is unknown. Only Contains gives LIKE there, and every other
            ' compare type gives "=".
            colAdditionalFields.Add(New DataClause With {.sFieldName = sField, .sCompareValue = sValue, .lCompareType = CType(lCompareType, PublicEnums.wfEnumCompareTypes)})
            Return True
        End Function

        ''' <summary>Restricts the rows by a free clause.</summary>
        Public Function bAddAdditionalClauseField(ByVal oClientInfo As ClientInfo, ByVal sClause As String) As Boolean
            ' Empty or Nothing clauses are ignored; the rest are used verbatim, each wrapped in
            ' parentheses by gsGetDBClause.
            If Not String.IsNullOrEmpty(sClause) Then colAdditionalClauses.Add(sClause)
            Return True
        End Function

        ''' <summary>
        ''' A view that is not in DataViewTables makes Collection.Item throw, so callers check
        ''' bItemExists first, except for the main view.
        ''' </summary>
        Friend Function oTable(ByVal sView As String) As DataViewTable
            Return DirectCast(DataViewTables.Item(sView), DataViewTable)
        End Function
    End Class

    Public Class DataViewTable
        Public sDataViewName As String = ""
        Public sTableName As String = ""
        ''' <summary>
        ''' An empty value leaves this view out of the PK_View columns, and as the main view it
        ''' leaves the default ORDER BY incomplete.
        ''' </summary>
        Public sPKField As String = ""
        Public lEntityID As Integer
        Public bCMSPermissions As Boolean
        ''' <summary>
        ''' Used as the ON condition of this view's LEFT JOIN.
        ''' </summary>
        Public sJoinClause As String = ""
    End Class

    Public Class DataViewField
        Public sDataViewName As String = ""
        Public sFieldName As String = ""
        Public sNameRecordSet As String = ""
        Public lFieldType As PublicEnums.wfEnumFieldTypes = PublicEnums.wfEnumFieldTypes.String_Type
        ''' <summary>
        ''' Holds the ResetValue read as a string by bAddDataFields.
        ''' </summary>
        Public vntResetValue As Object = ""
    End Class

    Public Class DataViewReference
        Public sReferenceViewName As String = ""
        ''' <summary>
        ''' When non-empty, it is ANDed to the join condition in gsGetDBTables, both sides in
        ''' parentheses.
        ''' </summary>
        Public sAdditionalClause As String = ""
    End Class

    ''' <summary>One search condition on a field of a data view (from tsUserDataViewClauses).</summary>
    Public Class DataClause
        Public sDataViewName As String = ""
        Public sFieldName As String = ""
        Public lCompareType As PublicEnums.wfEnumCompareTypes = PublicEnums.wfEnumCompareTypes.Equal
        Public lFieldType As PublicEnums.wfEnumFieldTypes = PublicEnums.wfEnumFieldTypes.String_Type
        ''' <summary>
        ''' Stored by bInitUserClause; gsGetDBClause does not read it.
        ''' </summary>
        Public lClauseType As Integer
        ''' <summary>
        ''' OR_Type clauses are grouped into one parenthesised OR group; any other mode joins with
        ''' AND.
        ''' </summary>
        Public lConcatMode As PublicEnums.wfEnumConcatTypes = PublicEnums.wfEnumConcatTypes.AND_Type
        Public sCompareValue As String = ""
        ''' <summary>
        ''' Non-empty turns the clause into BETWEEN sCompareValue AND sCompareValue2, whatever the
        ''' compare type.
        ''' </summary>
        Public sCompareValue2 As String = ""

        ''' <summary>
        ''' Does not set sCompareValue, sCompareValue2 or lConcatMode; they keep their current
        ''' values ("" and AND_Type on a new object). Returns False when the id has no row.
        ''' </summary>
        Public Function bInitUserClause(ByVal oClientInfo As ClientInfo, ByVal lUserDataViewClauseID As Integer) As Boolean
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT * FROM tsUserDataViewClauses WHERE UserDataViewClauseID=@p0", PublicEnums.wfEnumDataSources.wfDataSourceDB, lUserDataViewClauseID)
            If rs.EOF Then
                rs.Close()
                Return False
            End If
            sDataViewName = rs("DataViewName").sValue
            sFieldName = rs("FieldName").sValue
            lCompareType = CType(rs("CompareType").lValue, PublicEnums.wfEnumCompareTypes)
            lFieldType = CType(rs("FieldType").lValue, PublicEnums.wfEnumFieldTypes)
            lClauseType = rs("ClauseType").lValue
            rs.Close()
            Return True
        End Function
    End Class

End Namespace
