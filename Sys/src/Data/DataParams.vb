Namespace Global.dorrador.Sys.Data

    ''' <summary>
    ''' SQL with parameters, for new code: the values are passed in order and named @p0, @p1, ... in the text,
    ''' e.g. grsGetParamRecordset(oClientInfo, "SELECT * FROM tdX WHERE ID=@p0 AND Name=@p1", wfEnumDataSources.wfDataSourceDefault, lID, sName).
    ''' Nothing and Date.MinValue are sent as NULL.
    ''' </summary>
    Public Module DataParams

        Public Function grsGetParamRecordset(ByVal oClientInfo As ClientInfo, ByVal sSQL As String, ByVal lDataSource As Integer, ByVal ParamArray avValues() As Object) As Recordset
            Return DataCore.goOpen(Of Recordset)(oClientInfo, sSQL, lDataSource, 0, -1, avValues)
        End Function

        ''' <summary>The first value of the result, or vntDefault when there is no row or it is NULL.</summary>
        Public Function gvntGetParamValue(ByVal oClientInfo As ClientInfo, ByVal sSQL As String, ByVal lDataSource As Integer, ByVal vntDefault As Object, ByVal ParamArray avValues() As Object) As Object
            Dim vntValue As Object = DataCore.gvntFirstValue(oClientInfo, sSQL, lDataSource, avValues)
            Return If(vntValue, vntDefault)
        End Function

        ''' <summary>Runs a statement; the number of rows it changed.</summary>
        Public Function glParamExecute(ByVal oClientInfo As ClientInfo, ByVal sSQL As String, ByVal lDataSource As Integer, ByVal ParamArray avValues() As Object) As Integer
            Return DataCore.glExecute(oClientInfo, sSQL, lDataSource, avValues)
        End Function

    End Module

End Namespace
