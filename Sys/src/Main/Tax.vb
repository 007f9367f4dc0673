Imports dorrador.Sys.Data

Namespace Global.dorrador.Sys.Main

    ''' <summary>
    ''' Tax groups and tax keys: a product carries a tax group (tdProducts.TaxGroup); the tax key
    ''' of a group for a taxation (domestic, EU, ...) comes from tdTaxKeys, valid from a date.
    ''' </summary>
    Public Class Tax

        ''' <summary>
        ''' The tax method (group and taxation) of a product for a sale or purchase: the product's
        ''' tax group, or lDefault when the product has none.
        ''' </summary>
        Public Shared Function glGetTaxGroup(ByVal oClientInfo As ClientInfo, ByVal bSales As Boolean, ByVal lProductID As Integer, ByVal lTaxation As Integer, ByVal sTaxEuCountry As String, ByVal lDefault As Integer) As Integer
            Dim lTaxGroup As Integer

            lTaxGroup = Global.dorrador.Sys.Tools.DataTypeFunctions.glCInt(DataParams.gvntGetParamValue(oClientInfo, "SELECT TaxGroup FROM tdProducts WHERE ProductID=@p0", Data.PublicEnums.glDataSourceCustomer, 0, lProductID))
            If lTaxGroup = 0 Then Return lDefault
            Return Global.dorrador.Sys.Tools.DataTypeFunctions.glCInt(DataParams.gvntGetParamValue(oClientInfo, "SELECT TaxMethodID FROM tdTaxMethods WHERE TaxGroup=@p0 AND Taxation=@p1", Data.PublicEnums.glDataSourceCustomer, lDefault, lTaxGroup, lTaxation))
        End Function

        ''' <summary>
        ''' The tax key of the tax method valid on dtDate (the latest one starting on or before it),
        ''' 0 when there is none.
        ''' </summary>
        Public Shared Function glGetTaxKey(ByVal oClientInfo As ClientInfo, ByVal lTaxMethodID As Integer, ByVal sTaxEuCountry As String, ByVal dtDate As Date) As Integer
            Return Global.dorrador.Sys.Tools.DataTypeFunctions.glCInt(DataParams.gvntGetParamValue(oClientInfo, "SELECT TaxKey FROM tdTaxKeys WHERE TaxMethodID=@p0 AND (ValidFrom IS NULL OR ValidFrom <= @p1) ORDER BY ValidFrom DESC", Data.PublicEnums.glDataSourceCustomer, 0, lTaxMethodID, dtDate))
        End Function

        ''' <summary>How tax key lTaxKey is calculated (tdTaxKeys.TaxCalculation; 2 = no tax is charged, e.g. export), 0 if unknown.</summary>
        Public Shared Function glGetTaxCalculation(ByVal oClientInfo As ClientInfo, ByVal lTaxKey As Integer) As Integer
            Return Global.dorrador.Sys.Tools.DataTypeFunctions.glCInt(DataParams.gvntGetParamValue(oClientInfo, "SELECT TaxCalculation FROM tdTaxKeys WHERE TaxKey=@p0", Data.PublicEnums.glDataSourceCustomer, 0, lTaxKey))
        End Function

        ''' <summary>The description of the tax group of tax key lTaxKey (tdTaxKeys → tdTaxMethods → tdTaxGroups), "" if unknown.</summary>
        Public Shared Function gsGetTaxGroupDesc(ByVal oClientInfo As ClientInfo, ByVal lTaxKey As Integer) As String
            Return Global.dorrador.Sys.Tools.DataTypeFunctions.gsCStr(DataParams.gvntGetParamValue(oClientInfo, "SELECT g.TaxGroupDesc FROM tdTaxKeys k INNER JOIN tdTaxMethods m ON m.TaxMethodID=k.TaxMethodID INNER JOIN tdTaxGroups g ON g.TaxGroup=m.TaxGroup WHERE k.TaxKey=@p0", Data.PublicEnums.glDataSourceCustomer, "", lTaxKey))
        End Function

    End Class

End Namespace
