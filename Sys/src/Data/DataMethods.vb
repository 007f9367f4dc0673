' Layout (the execution is in DataCore.vb): class DataMethods holds every reader and writer as
' Shared members (DataMethods.x, Sys.Data.DataMethods.x, Imports ...DataMethods); DataMethods2 inherits them
' (DataMethods2.glDBExecute ...); the Module DataMethodsAll repeats the names so that files importing only the
' namespace dorrador.Sys.Data call them bare. A member reached through a type import wins over the module's.
Namespace Global.dorrador.Sys.Data

    ''' <summary>Reading and writing the databases. The last argument of each member picks the database (PublicEnums.wfEnumDataSources).</summary>
    Public Class DataMethods

        ''' <summary>SELECT sFields FROM sFrom [WHERE sWhere] [GROUP BY sGroupBy] [ORDER BY sOrderBy]; a WHERE 1=2 result still has its columns.</summary>
        Public Shared Function grsGetDBRecordset(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal sGroupBy As String = "", Optional ByVal sOrderBy As String = "", Optional ByVal lDataSource As Integer = 0) As Recordset
            ' gsSelect drops the WHERE, GROUP BY and ORDER BY parts that are Nothing or blank;
            ' e.g. ("A, B", "tsX", "Id=1") becomes "SELECT A, B FROM tsX WHERE Id=1". Skip 0 with
            ' take -1 loads every row. The clauses are spliced into the text as written, so values
            ' inside sWhere must already be SQL literals. lDataSource goes to
            ' DataConn.goGetCommand, which resolves it through DataSourceRouting before choosing
            ' the database.
            Return goOpen(Of Recordset)(oClientInfo, gsSelect(sFields, sFrom, sWhere, sGroupBy, sOrderBy), lDataSource, 0, -1)
        End Function

        ''' <summary>As grsGetDBRecordset (read fresh each time, so it never shows stale rows).</summary>
        Public Shared Function grsGetDBRecordsetCache(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal sGroupBy As String = "", Optional ByVal sOrderBy As String = "", Optional ByVal lDataSource As Integer = 0) As Recordset
            ' There is no cache layer here: the call forwards unchanged and queries the database
            ' each time.
            Return grsGetDBRecordset(oClientInfo, sFields, sFrom, sWhere, sGroupBy, sOrderBy, lDataSource)
        End Function

        ''' <summary>Runs a whole SQL statement and returns its rows.</summary>
        Public Shared Function grsGetDBRecordsetDirect(ByVal oClientInfo As ClientInfo, ByVal sSQL As String, Optional ByVal lDataSource As Integer = 0) As Recordset
            ' sSQL is sent exactly as given and every row is loaded. It may be any statement that
            ' returns a result set.
            Return goOpen(Of Recordset)(oClientInfo, sSQL, lDataSource, 0, -1)
        End Function

        ''' <summary>As grsGetDBRecordsetDirect.</summary>
        Public Shared Function grsGetDBRecordsetDirectCache(ByVal oClientInfo As ClientInfo, ByVal sSQL As String, Optional ByVal lDataSource As Integer = 0) As Recordset
            ' Forwards unchanged and reads fresh on every call, as grsGetDBRecordsetCache does.
            Return grsGetDBRecordsetDirect(oClientInfo, sSQL, lDataSource)
        End Function

        ''' <summary>One page (1-based, lPageSize rows) of the SELECT; page -1 = all rows. The statement runs as built (ORDER BY may name select aliases) and the page is cut from its rows.</summary>
        Public Shared Function grsGetDBRecordsetPage(ByVal oClientInfo As ClientInfo, ByVal lPage As Integer, ByVal lPageSize As Integer, ByVal sFields As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal sGroupBy As String = "", Optional ByVal sOrderBy As String = "", Optional ByVal lDataSource As Integer = 0) As Recordset
            ' gPageBounds turns the page number into rows to skip and take. Page 3 of size 20
            ' gives skip 40, take 20. Page 0 counts as page 1, so it gives skip 0. Page -1, or a
            ' size of 0 or less, gives skip 0 and take -1 (all rows).
            Dim lSkip, lTake As Integer
            gPageBounds(lPage, lPageSize, lSkip, lTake)
            ' The SQL gets no OFFSET/FETCH. The same statement goes to the server and the page is
            ' cut by the recordset's gLoad as the reader is read, which is why ORDER BY may use
            ' select aliases.
            Return goOpen(Of Recordset)(oClientInfo, gsSelect(sFields, sFrom, sWhere, sGroupBy, sOrderBy), lDataSource, lSkip, lTake)
        End Function

        ''' <summary>One page of a whole SQL statement; page -1 = all rows.</summary>
        Public Shared Function grsGetDBRecordsetPageDirect(ByVal oClientInfo As ClientInfo, ByVal lPage As Integer, ByVal lPageSize As Integer, ByVal sSQL As String, Optional ByVal lDataSource As Integer = 0) As Recordset
            ' Same bounds as grsGetDBRecordsetPage; e.g. page 2 of size 50 skips 50 rows and keeps
            ' up to 50.
            Dim lSkip, lTake As Integer
            gPageBounds(lPage, lPageSize, lSkip, lTake)
            ' sSQL is sent unchanged, and the skip and take are applied while loading, not in the
            ' statement.
            Return goOpen(Of Recordset)(oClientInfo, sSQL, lDataSource, lSkip, lTake)
        End Function

        ''' <summary>As grsGetDBRecordset, as a FastRecordset.</summary>
        Public Shared Function gfrsGetFastRecordset(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal sGroupBy As String = "", Optional ByVal sOrderBy As String = "", Optional ByVal lDataSource As Integer = 0) As FastRecordset
            ' Same path as grsGetDBRecordset, but goOpen is called with FastRecordset, so it
            ' builds one with New and fills it through that type's gLoad.
            Return goOpen(Of FastRecordset)(oClientInfo, gsSelect(sFields, sFrom, sWhere, sGroupBy, sOrderBy), lDataSource, 0, -1)
        End Function

        ''' <summary>As gfrsGetFastRecordset.</summary>
        Public Shared Function gfrsGetFastRecordsetCache(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal sGroupBy As String = "", Optional ByVal sOrderBy As String = "", Optional ByVal lDataSource As Integer = 0) As FastRecordset
            ' Forwards unchanged and reads fresh each time.
            Return gfrsGetFastRecordset(oClientInfo, sFields, sFrom, sWhere, sGroupBy, sOrderBy, lDataSource)
        End Function

        ''' <summary>SELECT sField FROM sFrom WHERE sWhere: the first value, or vntDefault when there is no row or it is NULL.</summary>
        Public Shared Function gvntGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal vntDefault As Object = Nothing, Optional ByVal lDataSource As Integer = 0) As Object
            ' gvntFirstValue reads at most one row, and returns Nothing for no row, no column or
            ' DBNull. Only that Nothing is swapped for vntDefault, so a stored 0 or "" comes back
            ' as itself.
            Dim vntValue As Object = gvntFirstValue(oClientInfo, gsSelect(sField, sFrom, sWhere, "", ""), lDataSource)
            If vntValue Is Nothing Then Return vntDefault
            Return vntValue
        End Function

        ''' <summary>The first value as text (sDefault if none).</summary>
        Public Shared Function gsGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal sDefault As String = "", Optional ByVal lDataSource As Integer = 0) As String
            ' The default goes in before conversion, so a missing value returns gsCStr(sDefault);
            ' any other value is converted by the same gsCStr.
            Return Tools.DataTypeFunctions.gsCStr(gvntGetDBValue(oClientInfo, sField, sFrom, sWhere, sDefault, lDataSource))
        End Function

        ''' <summary>As gsGetDBValue, but without a default given it answers "0" when there is no row (the callers test for "0").</summary>
        Public Shared Function gsGetDBValueCache(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal sDefault As String = "0", Optional ByVal lDataSource As Integer = 0) As String
            ' Only the optional default differs ("0" instead of ""); a default the caller gives is
            ' passed on as is.
            Return gsGetDBValue(oClientInfo, sField, sFrom, sWhere, sDefault, lDataSource)
        End Function

        ''' <summary>The first value as Integer (texts converted; lDefault if none).</summary>
        Public Shared Function glGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal lDefault As Integer = 0, Optional ByVal lDataSource As Integer = 0) As Integer
            ' lDefault is boxed as the fallback and then goes through glCInt like a read value. A
            ' text column such as "12" comes back as 12.
            Return Tools.DataTypeFunctions.glCInt(gvntGetDBValue(oClientInfo, sField, sFrom, sWhere, lDefault, lDataSource))
        End Function

        ''' <summary>The first value as Decimal (0/cDefault for none or NULL, e.g. SUM over no rows).</summary>
        Public Shared Function gcGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal cDefault As Decimal = 0, Optional ByVal lDataSource As Integer = 0) As Decimal
            ' SUM over no matching rows still returns one row holding NULL; gvntFirstValue maps
            ' that to Nothing, so the result is cDefault (0 unless given).
            Return Tools.DataTypeFunctions.gcCCur(gvntGetDBValue(oClientInfo, sField, sFrom, sWhere, cDefault, lDataSource))
        End Function

        ''' <summary>The first value as Boolean (-1/"True" = True).</summary>
        Public Shared Function gbGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal bDefault As Boolean = False, Optional ByVal lDataSource As Integer = 0) As Boolean
            ' The read value, or bDefault when there is none, is turned into True or False by
            ' gbCBool.
            Return Tools.DataTypeFunctions.gbCBool(gvntGetDBValue(oClientInfo, sField, sFrom, sWhere, bDefault, lDataSource))
        End Function

        ''' <summary>The first value as Date (texts parsed; dtDefault if none).</summary>
        Public Shared Function gdtGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal dtDefault As Date = Nothing, Optional ByVal lDataSource As Integer = 0) As Date
            ' dtDefault left out is Date's default value, Date.MinValue. That value comes back
            ' when there is no row or the value is NULL.
            Return Tools.DataTypeFunctions.gdtCDate(gvntGetDBValue(oClientInfo, sField, sFrom, sWhere, dtDefault, lDataSource))
        End Function

        ''' <summary>True when SELECT sField FROM sFrom WHERE sWhere has a row.</summary>
        Public Shared Function gbDBExists(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal lDataSource As Integer = 0) As Boolean
            ' Take 1 stops after the first row, and the result is True when that row exists.
            ' sField is still selected, so it must be a column or expression valid for sFrom.
            Return Not goOpen(Of Recordset)(oClientInfo, gsSelect(sField, sFrom, sWhere, "", ""), lDataSource, 0, 1).EOF
        End Function

        ''' <summary>SELECT COUNT(sCountExpr) FROM sFrom [WHERE sWhere]; sFrom may be a derived table "(SELECT ...) AS t".</summary>
        Public Shared Function glGetDBCount(ByVal oClientInfo As ClientInfo, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal sCountExpr As String = "*", Optional ByVal lDataSource As Integer = 0) As Integer
            ' A blank or Nothing expression falls back to "*", so the count is never built as
            ' "COUNT()".
            If sCountExpr Is Nothing OrElse sCountExpr.Trim() = "" Then sCountExpr = "*"
            ' Only text holding " GROUP BY " with a space on each side is treated as grouped (any
            ' case). Then the grouped select becomes a derived table and its rows are counted.
            ' E.g. sWhere "Y=1 GROUP BY Cust" gives "SELECT COUNT(*) FROM (SELECT COUNT(*) AS
            ' lCount FROM t WHERE Y=1 GROUP BY Cust) AS tCount", the number of customers.
            If sWhere IsNot Nothing AndAlso sWhere.IndexOf(" GROUP BY ", StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' a clause that groups counts its groups
                Return Tools.DataTypeFunctions.glCInt(gvntFirstValue(oClientInfo, "SELECT COUNT(*) FROM (" & gsSelect("COUNT(" & sCountExpr & ") AS lCount", sFrom, sWhere, "", "") & ") AS tCount", lDataSource))
            End If
            ' COUNT always returns one non-NULL row, so glCInt receives the count itself. sWhere
            ' may be blank, and then every row of sFrom is counted.
            Return Tools.DataTypeFunctions.glCInt(gvntFirstValue(oClientInfo, gsSelect("COUNT(" & sCountExpr & ")", sFrom, sWhere, "", ""), lDataSource))
        End Function

        ''' <summary>Runs a statement; the number of rows it changed.</summary>
        Public Shared Function glDBExecute(ByVal oClientInfo As ClientInfo, ByVal sSQL As String, Optional ByVal lDataSource As Integer = 0) As Integer
            ' glExecute returns Math.Max(ExecuteNonQuery(), 0). A statement for which SqlClient
            ' reports -1, such as one under SET NOCOUNT ON, therefore gives 0, not a negative
            ' count.
            Return glExecute(oClientInfo, sSQL, lDataSource)
        End Function

        ''' <summary>UPDATE sTable SET sSetList WHERE sWhere; the number of rows changed.</summary>
        Public Shared Function glDBUpdate(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sSetList As String, ByVal sWhere As String, Optional ByVal lDataSource As Integer = 0) As Integer
            Dim sSQL As String = "UPDATE " & sTable & " SET " & sSetList
            ' A blank sWhere leaves out the WHERE, so the UPDATE changes every row of sTable. E.g.
            ' ("tsX", "A=1", "") becomes "UPDATE tsX SET A=1".
            If sWhere IsNot Nothing AndAlso sWhere.Trim() <> "" Then sSQL &= " WHERE " & sWhere
            ' Returns the number of rows changed, never below 0.
            Return glExecute(oClientInfo, sSQL, lDataSource)
        End Function

        ''' <summary>DELETE sTable [WHERE sWhere] (sTable may be "t FROM t JOIN ..."); an empty clause deletes all rows.</summary>
        Public Shared Function glDBDelete(ByVal oClientInfo As ClientInfo, ByVal sTable As String, Optional ByVal sWhere As String = "", Optional ByVal lDataSource As Integer = 0) As Integer
            ' The text after DELETE is taken verbatim, so a join form works: "t FROM t JOIN u ON
            ' t.Id=u.Id" plus "u.X=1" becomes "DELETE t FROM t JOIN u ON t.Id=u.Id WHERE u.X=1".
            Dim sSQL As String = "DELETE " & sTable
            If sWhere IsNot Nothing AndAlso sWhere.Trim() <> "" Then sSQL &= " WHERE " & sWhere
            ' Returns the number of rows deleted, never below 0.
            Return glExecute(oClientInfo, sSQL, lDataSource)
        End Function

        ''' <summary>Writes a long text into sField of the rows of sWhere.</summary>
        Public Shared Function gbUpdateMemo(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sField As String, ByVal sText As String, ByVal sWhere As String, Optional ByVal lDataSource As Integer = 0) As Boolean
            ' The text goes as parameter @p0 through gAddParameters, so it needs no quoting.
            ' Nothing is stored as "" rather than NULL. WHERE is always appended, so sWhere must
            ' not be blank. True when at least one row changed.
            Return glExecute(oClientInfo, "UPDATE " & sTable & " SET " & sField & "=@p0 WHERE " & sWhere, lDataSource, New Object() {If(sText, "")}) > 0
        End Function

        ''' <summary>Writes binary data into sField of the rows of sWhere.</summary>
        Public Shared Function gbUpdateBinary(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sField As String, ByVal abData As Byte(), ByVal sWhere As String, Optional ByVal lDataSource As Integer = 0) As Boolean
            ' The bytes go as parameter @p0. Nothing becomes a zero-length array, so the column
            ' gets empty binary rather than NULL. True when at least one row changed.
            Return glExecute(oClientInfo, "UPDATE " & sTable & " SET " & sField & "=@p0 WHERE " & sWhere, lDataSource, New Object() {If(abData, New Byte() {})}) > 0
        End Function

    End Class

    ''' <summary>The writers, reached as DataMethods2.x (all members of DataMethods).</summary>
    Public Class DataMethods2
        Inherits DataMethods
    End Class

    ''' <summary>The members of DataMethods, promoted into the namespace dorrador.Sys.Data.</summary>
    Public Module DataMethodsAll

        ''' <summary>
        ''' Each module member passes every argument explicitly to DataMethods. The optional
        ''' defaults declared here are therefore the ones that callers importing only the namespace
        ''' get, and they must match those of DataMethods.
        ''' </summary>
        Public Function grsGetDBRecordset(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal sGroupBy As String = "", Optional ByVal sOrderBy As String = "", Optional ByVal lDataSource As Integer = 0) As Recordset
            Return DataMethods.grsGetDBRecordset(oClientInfo, sFields, sFrom, sWhere, sGroupBy, sOrderBy, lDataSource)
        End Function

        Public Function grsGetDBRecordsetCache(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal sGroupBy As String = "", Optional ByVal sOrderBy As String = "", Optional ByVal lDataSource As Integer = 0) As Recordset
            Return DataMethods.grsGetDBRecordsetCache(oClientInfo, sFields, sFrom, sWhere, sGroupBy, sOrderBy, lDataSource)
        End Function

        Public Function grsGetDBRecordsetDirect(ByVal oClientInfo As ClientInfo, ByVal sSQL As String, Optional ByVal lDataSource As Integer = 0) As Recordset
            Return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL, lDataSource)
        End Function

        Public Function grsGetDBRecordsetDirectCache(ByVal oClientInfo As ClientInfo, ByVal sSQL As String, Optional ByVal lDataSource As Integer = 0) As Recordset
            Return DataMethods.grsGetDBRecordsetDirectCache(oClientInfo, sSQL, lDataSource)
        End Function

        ''' <summary>
        ''' Page -1 still means all rows here, because the page arguments pass through to
        ''' gPageBounds unchanged.
        ''' </summary>
        Public Function grsGetDBRecordsetPage(ByVal oClientInfo As ClientInfo, ByVal lPage As Integer, ByVal lPageSize As Integer, ByVal sFields As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal sGroupBy As String = "", Optional ByVal sOrderBy As String = "", Optional ByVal lDataSource As Integer = 0) As Recordset
            Return DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sFrom, sWhere, sGroupBy, sOrderBy, lDataSource)
        End Function

        Public Function grsGetDBRecordsetPageDirect(ByVal oClientInfo As ClientInfo, ByVal lPage As Integer, ByVal lPageSize As Integer, ByVal sSQL As String, Optional ByVal lDataSource As Integer = 0) As Recordset
            Return DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL, lDataSource)
        End Function

        Public Function gfrsGetFastRecordset(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal sGroupBy As String = "", Optional ByVal sOrderBy As String = "", Optional ByVal lDataSource As Integer = 0) As FastRecordset
            Return DataMethods.gfrsGetFastRecordset(oClientInfo, sFields, sFrom, sWhere, sGroupBy, sOrderBy, lDataSource)
        End Function

        Public Function gfrsGetFastRecordsetCache(ByVal oClientInfo As ClientInfo, ByVal sFields As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal sGroupBy As String = "", Optional ByVal sOrderBy As String = "", Optional ByVal lDataSource As Integer = 0) As FastRecordset
            Return DataMethods.gfrsGetFastRecordsetCache(oClientInfo, sFields, sFrom, sWhere, sGroupBy, sOrderBy, lDataSource)
        End Function

        ''' <summary>
        ''' vntDefault is passed through unchanged; the swap for a missing or NULL value happens in
        ''' DataMethods.gvntGetDBValue.
        ''' </summary>
        Public Function gvntGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal vntDefault As Object = Nothing, Optional ByVal lDataSource As Integer = 0) As Object
            Return DataMethods.gvntGetDBValue(oClientInfo, sField, sFrom, sWhere, vntDefault, lDataSource)
        End Function

        Public Function gsGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal sDefault As String = "", Optional ByVal lDataSource As Integer = 0) As String
            Return DataMethods.gsGetDBValue(oClientInfo, sField, sFrom, sWhere, sDefault, lDataSource)
        End Function

        ''' <summary>
        ''' This "0" is the default that module callers get, so it must stay equal to the one in
        ''' DataMethods.gsGetDBValueCache.
        ''' </summary>
        Public Function gsGetDBValueCache(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal sDefault As String = "0", Optional ByVal lDataSource As Integer = 0) As String
            Return DataMethods.gsGetDBValueCache(oClientInfo, sField, sFrom, sWhere, sDefault, lDataSource)
        End Function

        Public Function glGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal lDefault As Integer = 0, Optional ByVal lDataSource As Integer = 0) As Integer
            Return DataMethods.glGetDBValue(oClientInfo, sField, sFrom, sWhere, lDefault, lDataSource)
        End Function

        Public Function gcGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal cDefault As Decimal = 0, Optional ByVal lDataSource As Integer = 0) As Decimal
            Return DataMethods.gcGetDBValue(oClientInfo, sField, sFrom, sWhere, cDefault, lDataSource)
        End Function

        Public Function gbGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal bDefault As Boolean = False, Optional ByVal lDataSource As Integer = 0) As Boolean
            Return DataMethods.gbGetDBValue(oClientInfo, sField, sFrom, sWhere, bDefault, lDataSource)
        End Function

        ''' <summary>
        ''' Left out, dtDefault is Date.MinValue here as well, and that is passed explicitly to
        ''' DataMethods.
        ''' </summary>
        Public Function gdtGetDBValue(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal dtDefault As Date = Nothing, Optional ByVal lDataSource As Integer = 0) As Date
            Return DataMethods.gdtGetDBValue(oClientInfo, sField, sFrom, sWhere, dtDefault, lDataSource)
        End Function

        Public Function gbDBExists(ByVal oClientInfo As ClientInfo, ByVal sField As String, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal lDataSource As Integer = 0) As Boolean
            Return DataMethods.gbDBExists(oClientInfo, sField, sFrom, sWhere, lDataSource)
        End Function

        ''' <summary>
        ''' sCountExpr "*" and the GROUP BY detection are both handled in DataMethods.glGetDBCount.
        ''' </summary>
        Public Function glGetDBCount(ByVal oClientInfo As ClientInfo, ByVal sFrom As String, Optional ByVal sWhere As String = "", Optional ByVal sCountExpr As String = "*", Optional ByVal lDataSource As Integer = 0) As Integer
            Return DataMethods.glGetDBCount(oClientInfo, sFrom, sWhere, sCountExpr, lDataSource)
        End Function

        Public Function glDBExecute(ByVal oClientInfo As ClientInfo, ByVal sSQL As String, Optional ByVal lDataSource As Integer = 0) As Integer
            Return DataMethods.glDBExecute(oClientInfo, sSQL, lDataSource)
        End Function

        Public Function glDBUpdate(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sSetList As String, ByVal sWhere As String, Optional ByVal lDataSource As Integer = 0) As Integer
            Return DataMethods.glDBUpdate(oClientInfo, sTable, sSetList, sWhere, lDataSource)
        End Function

        ''' <summary>
        ''' An empty sWhere here is forwarded too, and then every row of sTable is deleted.
        ''' </summary>
        Public Function glDBDelete(ByVal oClientInfo As ClientInfo, ByVal sTable As String, Optional ByVal sWhere As String = "", Optional ByVal lDataSource As Integer = 0) As Integer
            Return DataMethods.glDBDelete(oClientInfo, sTable, sWhere, lDataSource)
        End Function

        Public Function gbUpdateMemo(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sField As String, ByVal sText As String, ByVal sWhere As String, Optional ByVal lDataSource As Integer = 0) As Boolean
            Return DataMethods.gbUpdateMemo(oClientInfo, sTable, sField, sText, sWhere, lDataSource)
        End Function

        Public Function gbUpdateBinary(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sField As String, ByVal abData As Byte(), ByVal sWhere As String, Optional ByVal lDataSource As Integer = 0) As Boolean
            ' Returns DataMethods' answer: True only when the UPDATE changed a row.
            Return DataMethods.gbUpdateBinary(oClientInfo, sTable, sField, abData, sWhere, lDataSource)
        End Function

    End Module

End Namespace
