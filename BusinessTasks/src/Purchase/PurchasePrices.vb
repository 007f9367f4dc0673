Imports dorrador.Sys.Data

Namespace Global.dorrador.BusinessTasks.Purchase.Prices

    ''' <summary>
    ''' Supplier prices of products (tdPurchasePrices): one row per supplier, product and
    ''' minimum quantity; the row with the largest minimum quantity not above the ordered
    ''' quantity applies.
    ''' </summary>
    Public Class PurchasePrices

        ''' <summary>
        ''' Net unit price of the product at the supplier for cQuantity (0 when none is kept).
        ''' A price row without currency applies to every currency.
        ''' </summary>
        Public Shared Function gcGetProductPrice(ByVal oClientInfo As ClientInfo, ByVal lSupplierID As Integer, ByVal lProductID As Integer, ByVal cQuantity As Decimal, ByVal sCurrUnit As String,
                                                 ByVal bGross As Boolean, ByVal dtDate As Date, ByVal lTaxKey As Integer, ByVal lPriceDecimals As Integer, ByVal lVariantID As Integer, ByVal sUnit As String, ByVal lDefault As Integer) As Decimal
            Dim rs As Recordset = mrsPriceRow(oClientInfo, lSupplierID, lProductID, cQuantity, sCurrUnit, dtDate)
            If rs.EOF Then Return 0
            Return Math.Round(rs("Price").cValue, lPriceDecimals)
        End Function

        ''' <summary>
        ''' Discount in percent of the supplier's price row for cQuantity (0 when none).
        ''' </summary>
        Public Shared Function gcGetProductDiscount(ByVal oClientInfo As ClientInfo, ByVal lSupplierID As Integer, ByVal lProductID As Integer, ByVal cQuantity As Decimal, ByVal dtDate As Date,
                                                    ByVal bWithGroupDiscount As Boolean, ByVal sUnit As String, ByVal lDefault As Integer) As Decimal
            Dim rs As Recordset = mrsPriceRow(oClientInfo, lSupplierID, lProductID, cQuantity, "", dtDate)
            If rs.EOF Then Return 0
            Return rs("Discount").cValue
        End Function

        Private Shared Function mrsPriceRow(ByVal oClientInfo As ClientInfo, ByVal lSupplierID As Integer, ByVal lProductID As Integer, ByVal cQuantity As Decimal, ByVal sCurrUnit As String, ByVal dtDate As Date) As Recordset
            Return BTDataAccess.grsQuery(oClientInfo, "SELECT Price, Discount FROM tdPurchasePrices WHERE SupplierID=@p0 AND ProductID=@p1 AND MinQuantity <= @p2 AND (@p3 = '' OR CurrUnit = '' OR CurrUnit=@p3) ORDER BY MinQuantity DESC",
                                         lSupplierID, lProductID, cQuantity, sCurrUnit)
        End Function

    End Class

End Namespace
