Imports dorrador.Sys.Data

Namespace Global.dorrador.BusinessTasks.Stock.StockLock

    ''' <summary>
    ''' Stock locks: a record of an entity (a product) locked against the stock movements named in
    ''' sMovementExclusion, kept in tdStockLocks.
    ''' </summary>
    Public Class StockLock

        ''' <summary>Removes every lock of the record; True also when there was none.</summary>
        Public Shared Function gbResetLock(ByVal oClientInfo As ClientInfo, ByVal lRecordID As Integer, ByVal sEntityName As String) As Boolean
            DataParams.glParamExecute(oClientInfo, "DELETE FROM tdStockLocks WHERE EntityName=@p0 AND RecordID=@p1",
                                      wfEnumDataSources.wfDataSourceDB, sEntityName, lRecordID)
            Return True
        End Function

        ''' <summary>
        ''' Sets a lock of the record for the movements in sMovementExclusion, for a warehouse
        ''' (0 = all), a number range and a variant mask ("*" = all). Returns the lock's ID, 0 when
        ''' nothing was written.
        ''' </summary>
        Public Shared Function glSetLock(ByVal oClientInfo As ClientInfo, ByVal lRecordID As Integer, ByVal sEntityName As String,
                                         ByVal sMovementExclusion As String, ByVal lWarehouseID As Integer,
                                         ByVal sFromNumber As String, ByVal sToNumber As String, ByVal sVariantMask As String) As Integer
            If sMovementExclusion = "" Then Return 0
            Dim lLockID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdStockLocks")
            If DataParams.glParamExecute(oClientInfo,
                "INSERT INTO tdStockLocks(StockLockID,EntityName,RecordID,MovementExclusion,WarehouseID,FromNumber,ToNumber,VariantMask,CreationDate,CreationUser) VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9)",
                wfEnumDataSources.wfDataSourceDB,
                lLockID, sEntityName, lRecordID, sMovementExclusion, lWarehouseID, sFromNumber, sToNumber, sVariantMask,
                Now, oClientInfo.oClientProperties.sCurrentUser) <> 1 Then Return 0
            Return lLockID
        End Function

    End Class

End Namespace

Namespace Global.dorrador.BusinessTasks.Stock.StockValuation

    Public Class Valuation

        ''' <summary>
        ''' The net purchase price of one base unit from the product's main supplier
        ''' (tdProductSuppliers: Price less Discount percent, per PriceUnit); 0 without one.
        ''' </summary>
        Public Shared Function gcGetSupplierPrice(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer) As Decimal
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo,
                "SELECT ps.Price, ps.Discount, ps.PriceUnit FROM tdProducts p INNER JOIN tdProductSuppliers ps ON ps.ProductID=p.ProductID AND ps.SupplierID=p.MainSupplier WHERE p.ProductID=@p0",
                wfEnumDataSources.wfDataSourceDB, lProductID)
            Dim cPrice As Decimal = 0
            If Not rs.EOF Then
                Dim cPriceUnit As Decimal = rs.Fields("PriceUnit").cValue
                If cPriceUnit = 0 Then cPriceUnit = 1
                cPrice = rs.Fields("Price").cValue * (1 - rs.Fields("Discount").cValue / 100) / cPriceUnit
            End If
            rs.Close()
            Return Math.Round(cPrice, 4)
        End Function

    End Class

End Namespace
