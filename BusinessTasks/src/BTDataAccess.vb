Imports dorrador.Sys.Data

Namespace Global.dorrador.BusinessTasks

    ''' <summary>
    ''' Parameterised SQL of the business modules on the customer database: values go in as @p0,
    ''' @p1, ... in the order given.
    ''' </summary>
    Friend NotInheritable Class BTDataAccess

        Private Sub New()
        End Sub

        Public Shared Function glExecute(ByVal oClientInfo As ClientInfo, ByVal sSql As String, ByVal ParamArray aValues() As Object) As Integer
            Return DataParams.glParamExecute(oClientInfo, sSql, PublicEnums.glDataSourceCustomer, aValues)
        End Function

        Public Shared Function grsQuery(ByVal oClientInfo As ClientInfo, ByVal sSql As String, ByVal ParamArray aValues() As Object) As Recordset
            Return DataParams.grsGetParamRecordset(oClientInfo, sSql, PublicEnums.glDataSourceCustomer, aValues)
        End Function

        ''' <summary>
        ''' First column of the first row as Integer (0 for no row or NULL).
        ''' </summary>
        Public Shared Function glScalarInt(ByVal oClientInfo As ClientInfo, ByVal sSql As String, ByVal ParamArray aValues() As Object) As Integer
            Dim rs As Recordset = grsQuery(oClientInfo, sSql, aValues)
            If rs.EOF Then Return 0
            Return rs.Fields(0).lValue
        End Function

        ''' <summary>
        ''' First column of the first row as Decimal (0 for no row or NULL).
        ''' </summary>
        Public Shared Function gcScalarDec(ByVal oClientInfo As ClientInfo, ByVal sSql As String, ByVal ParamArray aValues() As Object) As Decimal
            Dim rs As Recordset = grsQuery(oClientInfo, sSql, aValues)
            If rs.EOF Then Return 0
            Return rs.Fields(0).cValue
        End Function

        ''' <summary>
        ''' A date as parameter value: no date (MinValue) becomes NULL.
        ''' </summary>
        Public Shared Function gvDate(ByVal dtValue As Date) As Object
            If dtValue = Date.MinValue Then Return DBNull.Value
            Return dtValue
        End Function

    End Class

End Namespace
