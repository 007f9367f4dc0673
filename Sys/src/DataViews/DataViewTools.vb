Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.DataViews

    ''' <summary>The user data views of the customer database (tdUserDataViews, tdUserDataViewFields).</summary>
    Public Class DataViewTools

        ''' <summary>
        ''' Imports a data view definition
        ''' (&lt;DataView DataViewName="..." UserDataViewDesc="..."&gt;&lt;Field FieldName="..."/&gt;...&lt;/DataView&gt;)
        ''' as user data view lDataviewID; 0 or an unknown ID makes a new one, whose ID is handed back.
        ''' </summary>
        Public Shared Function gbImportDataView(ByVal oClientInfo As ClientInfo, ByRef lDataviewID As Integer, ByVal sXml As String) As Boolean
            ' Parsing comes first, so a malformed document is logged and rejected before any row
            ' of either table is written.
            Dim oDoc As New Global.System.Xml.XmlDocument
            Try
                oDoc.LoadXml(sXml)
            Catch ex As Exception
                oClientInfo.LogSysEvent("gbImportDataView: " & ex.Message)
                Return False
            End Try
            Dim oRoot As Global.System.Xml.XmlElement = oDoc.DocumentElement
            Dim sName As String = oRoot.GetAttribute("DataViewName")
            ' The root must carry DataViewName; without it the function returns False with nothing
            ' stored, while an empty UserDataViewDesc falls back to the name.
            If sName = "" Then Return False
            Dim sDesc As String = oRoot.GetAttribute("UserDataViewDesc")
            If sDesc = "" Then sDesc = sName
            Dim eDS As wfEnumDataSources = wfEnumDataSources.wfDataSourceDB

            ' An ID that has no tdUserDataViews row is reset to 0, so importing with a stale ID
            ' creates a new view instead of updating nothing; the ByRef parameter then hands the
            ' new ID back.
            If lDataviewID <> 0 AndAlso CInt(DataParams.gvntGetParamValue(oClientInfo, "SELECT COUNT(*) FROM tdUserDataViews WHERE UserDataViewID=@p0", eDS, 0, lDataviewID)) = 0 Then lDataviewID = 0
            If lDataviewID = 0 Then
                ' The new ID is taken before the insert, so the same number goes into the view row
                ' and into every field row written below.
                lDataviewID = RecordID.glGetNextRecordID(oClientInfo, "tdUserDataViews")
                DataParams.glParamExecute(oClientInfo, "INSERT INTO tdUserDataViews(UserDataViewID,DataViewName,UserDataViewDesc,Owner,DataViewXml) VALUES (@p0,@p1,@p2,'*',@p3)",
                                          eDS, lDataviewID, sName, sDesc, sXml)
            Else
                DataParams.glParamExecute(oClientInfo, "UPDATE tdUserDataViews SET DataViewName=@p1, UserDataViewDesc=@p2, DataViewXml=@p3 WHERE UserDataViewID=@p0",
                                          eDS, lDataviewID, sName, sDesc, sXml)
                ' Old field rows are removed before the loop reinserts them, so a re-import
                ' replaces the field list instead of appending to it.
                DataParams.glParamExecute(oClientInfo, "DELETE FROM tdUserDataViewFields WHERE UserDataViewID=@p0", eDS, lDataviewID)
            End If
            Dim lIndex As Integer = 0
            ' SelectNodes("Field") takes only direct Field children of the root, in document
            ' order; a Field without a FieldName attribute is stored with an empty name.
            For Each oField As Global.System.Xml.XmlElement In oRoot.SelectNodes("Field")
                ' FieldIndex counts from 1 in document order, which is the order
                ' gcolGetUserDataViewFieldsAll reads back through ORDER BY FieldIndex; three Field
                ' elements get 1, 2 and 3.
                lIndex += 1
                DataParams.glParamExecute(oClientInfo, "INSERT INTO tdUserDataViewFields(UserDataViewID,FieldName,FieldIndex) VALUES (@p0,@p1,@p2)",
                                          eDS, lDataviewID, oField.GetAttribute("FieldName"), lIndex)
            Next
            Return True
        End Function

        ''' <summary>
        ''' The fields of user data view lDataView in their order (tdUserDataViewFields; a name without
        ''' "View." belongs to the main view), each a DynamicObject with DVName, FieldName, FieldDesc
        ''' (tsDataViewFields) and DVDesc (the user data view's description). With sFields "*" and no
        ''' fields chosen, all fields of the main view (tsDataViewFields) are listed.
        ''' </summary>
        Public Shared Function gcolGetUserDataViewFieldsAll(ByVal oClientInfo As ClientInfo, ByVal lDataView As Integer, Optional ByVal sFields As String = "*") As Sys.Tools.Collection
            Dim colFields As New Sys.Tools.Collection
            Dim eDS As wfEnumDataSources = wfEnumDataSources.wfDataSourceDB
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT DataViewName, UserDataViewDesc FROM tdUserDataViews WHERE UserDataViewID=@p0", eDS, lDataView)
            ' An unknown view ID yields an empty collection rather than an error.
            If rs.EOF Then Return colFields
            Dim sMainView As String = rs("DataViewName").sValue
            Dim sDVDesc As String = rs("UserDataViewDesc").sValue
            Dim colNames As New List(Of String)
            rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT FieldName FROM tdUserDataViewFields WHERE UserDataViewID=@p0 ORDER BY FieldIndex", eDS, lDataView)
            Do While Not rs.EOF
                colNames.Add(rs("FieldName").sValue)
                rs.MoveNext()
            Loop
            ' sFields is consulted only here: the main view's fields are listed when the user view
            ' has no stored fields and sFields is "*"; any other value leaves the result empty in
            ' that case.
            If colNames.Count = 0 AndAlso sFields = "*" Then
                rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT FieldName FROM tsDataViewFields WHERE DataViewName=@p0", eDS, sMainView)
                Do While Not rs.EOF
                    ' These names get the main view as prefix so the split below gives the main
                    ' view back.
                    colNames.Add(sMainView & "." & rs("FieldName").sValue)
                    rs.MoveNext()
                Loop
            End If
            For Each sName As String In colNames
                Dim oField As New Sys.Tools.DynamicObject
                Dim sView As String = sMainView
                Dim sField As String = sName
                ' A name is split at its first dot: "Orders.Date" gives view Orders and field
                ' Date, "Orders.A.B" gives view Orders and field A.B, and "Date" keeps the main
                ' view.
                If sName.Contains(".") Then
                    sView = sName.Substring(0, sName.IndexOf("."c))
                    sField = sName.Substring(sName.IndexOf("."c) + 1)
                End If
                oField.Prop("DVName") = sView
                oField.Prop("FieldName") = sField
                ' @p0 is the view and @p1 the field; the value before them is what the call
                ' returns when no row matches, so a field missing from tsDataViewFields gets its
                ' own name as description.
                oField.Prop("FieldDesc") = Sys.Tools.DataTypeFunctions.gsCStr(DataParams.gvntGetParamValue(oClientInfo, "SELECT FieldDesc FROM tsDataViewFields WHERE DataViewName=@p0 AND FieldName=@p1", eDS, sField, sView, sField))
                oField.Prop("DVDesc") = sDVDesc
                ' The key has the same "View.Field" form that gbSetDataViewFieldsAll rebuilds from
                ' DVName and FieldName.
                colFields.Add(oField, sView & "." & sField)
            Next
            Return colFields
        End Function

        ''' <summary>Gives the data view oDataView the fields of user data view lDataView (see gcolGetUserDataViewFieldsAll).</summary>
        Public Shared Function gbSetDataViewFieldsAll(ByVal oClientInfo As ClientInfo, ByVal oDataView As DataView, ByVal lDataView As Integer, Optional ByVal sFields As String = "*") As Boolean
            Dim colNames As New List(Of String)
            For Each oField As Sys.Tools.DynamicObject In gcolGetUserDataViewFieldsAll(oClientInfo, lDataView, sFields)
                colNames.Add(oField.sProp("DVName") & "." & oField.sProp("FieldName"))
            Next
            ' The field list is replaced by a new collection first, so the user view's fields take
            ' the place of any fields the view had.
            oDataView.DataViewFields = New Sys.Tools.Collection
            ' Names go as one semicolon-separated string, e.g. "Orders.ID;Orders.Date"; with no
            ' fields found this is an empty string.
            Return oDataView.bAddDataFields(oClientInfo, String.Join(";", colNames))
        End Function


        ''' <summary>The select list of the data view (DataViewMethods builds it).</summary>
        Public Shared Function gsGetDataViewDBFields(ByVal oClientInfo As ClientInfo, ByVal oDataView As DataView) As String
            Return DataViewMethods.gsGetDBFields(oDataView)
        End Function

        ''' <summary>
        ''' Like the select-list and order helpers, a direct pass-through to DataViewMethods;
        ''' oClientInfo is not used.
        ''' </summary>
        Public Shared Function gsGetDataViewDBTables(ByVal oClientInfo As ClientInfo, ByVal oDataView As DataView) As String
            Return DataViewMethods.gsGetDBTables(oDataView)
        End Function

        ''' <summary>The WHERE clause with the compare values written as literals (for the log of the CMS data view mode).</summary>
        Public Shared Function gsGetDataViewDBClause(ByVal oClientInfo As ClientInfo, ByVal oDataView As DataView) As String
            Dim colValues As New List(Of Object)
            ' gsGetDBClause fills colValues so that entry i belongs to placeholder @pi.
            Dim sClause As String = DataViewMethods.gsGetDBClause(oDataView, colValues)
            ' Replacing from the highest index down keeps @p1 from matching the start of @p10:
            ' with eleven values @p10 is replaced before @p1 is.
            For lIndex As Integer = colValues.Count - 1 To 0 Step -1
                sClause = sClause.Replace("@p" & lIndex, DataTools.gsStr2Sql(colValues(lIndex)))
            Next
            Return sClause
        End Function

        Public Shared Function gsGetDataViewDBOrder(ByVal oClientInfo As ClientInfo, ByVal oDataView As DataView) As String
            Return DataViewMethods.gsGetDBOrder(oDataView)
        End Function

    End Class

End Namespace
