Imports dorrador.Sys.Data

Namespace Main

    ''' <summary>
    ''' Currencies of the company: tdCurrencies names the internal currency from a period on
    ''' (InternalFromPeriod), tdCurrencyRates holds the rates (units of internal currency per unit).
    ''' </summary>
    Public Module Currencies

        ''' <summary>The internal currency valid in lPeriod: the one named internal last before it.</summary>
        Public Function gsCurrUnitInternal(ByVal oClientInfo As ClientInfo, ByVal lPeriod As Integer) As String
            Dim rs As Recordset

            rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT TOP 1 CurrUnit FROM tdCurrencies WHERE InternalFromPeriod<=@p0 ORDER BY InternalFromPeriod DESC", glDataSourceCustomer, lPeriod)
            If rs.EOF Then Return ""
            Return rs(0).sValue
        End Function

        ''' <summary>
        ''' The rate of sCurrUnit on dtDate: 1 for the internal currency (or none given), the last rate
        ''' valid on that date otherwise, 0 when the currency has no rate.
        ''' </summary>
        Public Function gdCurrRate(ByVal oClientInfo As ClientInfo, ByVal dtDate As Date, ByVal sCurrUnit As String) As Decimal
            Dim rs As Recordset

            If sCurrUnit = "" Then Return 1D
            If String.Equals(sCurrUnit, gsCurrUnitInternal(oClientInfo, Period.glDate2Period(oClientInfo, dtDate)), StringComparison.OrdinalIgnoreCase) Then Return 1D

            rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT TOP 1 CurrRate FROM tdCurrencyRates WHERE CurrUnit=@p0 AND ValidFrom<=@p1 ORDER BY ValidFrom DESC", glDataSourceCustomer, sCurrUnit, dtDate)
            If rs.EOF Then Return 0D
            Return rs(0).cValue
        End Function

    End Module

End Namespace
