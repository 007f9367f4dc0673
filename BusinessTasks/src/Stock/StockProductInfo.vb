Imports dorrador.Sys.Data

Namespace Global.dorrador.BusinessTasks.Stock.StockMain

    ''' <summary>
    ''' Stock figures of a product, read from tdStockMain / tdStockWarehouses (kept in the base
    ''' unit). Variant 0 means all variants of the product.
    ''' </summary>
    Public Class StockProductInfo

        ''' <summary>
        ''' Stock of the product in all warehouses, in sUnit (base unit when empty).
        ''' </summary>
        Public Shared Function gcGetProductStock(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer, ByVal sUnit As String) As Decimal
            Return mcToUnit(oClientInfo, lProductID, sUnit, mcStock(oClientInfo, lProductID, lVariantID, 0))
        End Function

        ''' <summary>
        ''' Stock less the quantities of open reservations, in sUnit.
        ''' </summary>
        Public Shared Function gcGetProductAvailableStock(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer, ByVal sUnit As String) As Decimal
            Dim cReserved As Decimal

            cReserved = BTDataAccess.gcScalarDec(oClientInfo, "SELECT SUM(Quantity) FROM tdStockReservationPositions WHERE ProductID=@p0 AND IsComplete=0", lProductID)
            Return mcToUnit(oClientInfo, lProductID, sUnit, mcStock(oClientInfo, lProductID, lVariantID, 0) - cReserved)
        End Function

        ''' <summary>
        ''' Stock of the product in one warehouse, in the base unit. The movement type is the one
        ''' the stock is going to be moved with; it does not change the figure.
        ''' </summary>
        Public Shared Function gcGetWarehouseStock(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer, ByVal lWarehouseID As Integer, ByVal lMovementType As Integer) As Decimal
            Return mcStock(oClientInfo, lProductID, lVariantID, lWarehouseID)
        End Function

        ''' <summary>
        ''' Tells whether the product has variants and whether it carries serial numbers
        ''' (a dimension whose type is a serial number).
        ''' </summary>
        Public Shared Function gbGetVariantInfo(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByRef bHasVariants As Boolean, ByRef bHasSerials As Boolean) As Boolean
            bHasVariants = BTDataAccess.glScalarInt(oClientInfo, "SELECT COUNT(*) FROM tdProductVariants WHERE ProductID=@p0", lProductID) > 0
            bHasSerials = BTDataAccess.glScalarInt(oClientInfo, "SELECT COUNT(*) FROM tdProductDimensions pd INNER JOIN tdDimensions d ON d.DimensionID = pd.DimensionID INNER JOIN tdDimensionTypes t ON t.DimensionTypeID = d.DimensionType WHERE pd.ProductID=@p0 AND t.IsSerialNumber=-1", lProductID) > 0
            Return True
        End Function

        ''' <summary>
        ''' Valuation price of the product for the division, falling back to division 0.
        ''' </summary>
        Friend Shared Function gcGetValuationPrice(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lDivisionNr As Integer) As Decimal
            Dim rs As Recordset

            rs = BTDataAccess.grsQuery(oClientInfo, "SELECT ValuationPrice FROM tdProductStockInfo WHERE ProductID=@p0 AND VariantID=0 AND DivisionNr IN (@p1, 0) ORDER BY DivisionNr DESC", lProductID, lDivisionNr)
            If rs.EOF Then Return 0
            Return rs("ValuationPrice").cValue
        End Function

        Private Shared Function mcStock(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer, ByVal lWarehouseID As Integer) As Decimal
            Return BTDataAccess.gcScalarDec(oClientInfo, "SELECT SUM(w.WarehouseQuantity) FROM tdStockWarehouses w INNER JOIN tdStockMain m ON m.StockMainID = w.StockMainID WHERE m.ProductID=@p0 AND (@p1 = 0 OR w.VariantID=@p1) AND (@p2 = 0 OR w.WarehouseID=@p2)", lProductID, lVariantID, lWarehouseID)
        End Function

        Private Shared Function mcToUnit(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal sUnit As String, ByVal cBaseQuantity As Decimal) As Decimal
            Dim cQuantity As Decimal

            If sUnit = "" Then Return cBaseQuantity
            If Not Base.ProductUnits.ProductUnit.gbConvertToTargetUnit(oClientInfo, cBaseQuantity, sUnit, lProductID, cQuantity) Then Return cBaseQuantity
            Return cQuantity
        End Function

    End Class

End Namespace
