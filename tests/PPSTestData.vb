Imports Xunit
Imports dorrador.Sys.Data

''' <summary>
''' Master data the production-order tests make for themselves: products, released bills of
''' materials, stock, sales orders. Keys come from the program's own record IDs.
''' </summary>
Public Module PPSTestData

    Private Function mlExec(ByVal oClientInfo As ClientInfo, ByVal sSql As String, ByVal ParamArray avValues() As Object) As Integer
        Return DataParams.glParamExecute(oClientInfo, sSql, PublicEnums.glDataSourceCustomer, avValues)
    End Function

    ''' <summary>A product with base unit "Stk" (ProductType 8 = made in production).</summary>
    Public Function glNewProduct(ByVal oClientInfo As ClientInfo, ByVal lProductType As Integer, Optional ByVal sMatchcode As String = "Teil") As Integer
        Dim lProductID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdProducts")
        mlExec(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode, Name1, BaseUnit, BaseDecimals, ProductType, DivisionDependency) VALUES (@p0, @p1, @p2, @p2, 'Stk', 0, @p3, 0)",
               lProductID, "P" & lProductID, sMatchcode, lProductType)
        Return lProductID
    End Function

    ''' <summary>
    ''' A released bill of materials (Status 1) of lProductID whose positions take the given
    ''' quantities of the given products (pairs product ID, quantity). Returns the ComponentID.
    ''' </summary>
    Public Function glNewBOM(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal ParamArray avParts() As Object) As Integer
        Dim lComponentID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdComponents")
        mlExec(oClientInfo, "INSERT INTO tdComponents (ComponentID, ProductID, VariantID, VersionID, Status, ScrapPercentage, DescriptionText) VALUES (@p0, @p1, 0, 1, 1, 0, 'Stueckliste')",
               lComponentID, lProductID)
        For lIndex As Integer = 0 To avParts.Length - 1 Step 2
            mlExec(oClientInfo, "INSERT INTO tdComponentPos (ComponentPosID, ComponentID, ParentID, PosIndex, ComponentPosTypeID, ReferenceKeyID, ReferenceKeyVariantID, Quantity, ComponentPosUnit, ComponentPosDecimals, ReferenceIsFixed, BaseUnit, IsPrintable) VALUES (@p0, @p1, 0, @p2, 2, @p3, 0, @p4, 'Stk', 0, 0, 'Stk', -1)",
                   RecordID.glGetNextRecordID(oClientInfo, "tdComponentPos"), lComponentID, lIndex \ 2 + 1, avParts(lIndex), avParts(lIndex + 1))
        Next
        Return lComponentID
    End Function

    ''' <summary>
    ''' A bill of materials of lProductID holding the sub-assembly lSubProductID (ComponentPosTypeID 1,
    ''' fixed reference: it gets a sub-order) cQuantity times. Returns the ComponentPosID.
    ''' </summary>
    Public Function glNewSubAssemblyPos(ByVal oClientInfo As ClientInfo, ByVal lComponentID As Integer, ByVal lSubProductID As Integer, ByVal cQuantity As Decimal) As Integer
        Dim lComponentPosID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdComponentPos")
        mlExec(oClientInfo, "INSERT INTO tdComponentPos (ComponentPosID, ComponentID, ParentID, PosIndex, ComponentPosTypeID, ReferenceKeyID, ReferenceKeyVariantID, Quantity, ComponentPosUnit, ComponentPosDecimals, ReferenceIsFixed, BaseUnit, IsPrintable) VALUES (@p0, @p1, 0, 9, 1, @p2, 0, @p3, 'Stk', 0, -1, 'Stk', -1)",
               lComponentPosID, lComponentID, lSubProductID, cQuantity)
        Return lComponentPosID
    End Function

    ''' <summary>Production warehouses of a product (division 0): parts go out of lOut, products come into lIn.</summary>
    Public Sub gSetWarehouses(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lIn As Integer, ByVal lOut As Integer)
        mlExec(oClientInfo, "INSERT INTO tdProductStockInfo (ProductID, VariantID, DivisionNr, ManufacturingWarehouseIn, ManufacturingWarehouseOut, ValuationPrice) VALUES (@p0, 0, 0, @p1, @p2, 2)",
               lProductID, lIn, lOut)
    End Sub

    ''' <summary>Stock of a product in a warehouse (base unit).</summary>
    Public Function gcStock(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lWarehouseID As Integer) As Decimal
        Return dorrador.BusinessTasks.Stock.StockMain.StockProductInfo.gcGetWarehouseStock(oClientInfo, lProductID, 0, lWarehouseID, 0)
    End Function

    ''' <summary>Books cQuantity of a product into a warehouse (a stock session of its own).</summary>
    Public Sub gAddStock(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lWarehouseID As Integer, ByVal cQuantity As Decimal)
        Dim oSession As New dorrador.BusinessTasks.Stock.StockMain.StockSession
        Dim oPos As New dorrador.BusinessTasks.Stock.StockMain.StockSessionPos
        oSession.bInit(oClientInfo)
        Assert.True(oSession.bCreateSessionDirect(oClientInfo))
        oPos.oProperties.Prop("ProductID") = lProductID
        oPos.oProperties.Prop("TargetWarehouseID") = lWarehouseID
        oPos.oProperties.Prop("Quantity") = cQuantity
        oPos.oProperties.Prop("Unit") = "Stk"
        Assert.True(oPos.bSavePositionDirect(oClientInfo, oSession.oProperties.lProp("SessionID"), dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockProcessModes.wfProcessModeNormal), oClientInfo.oErrors.sErrText)
    End Sub

    ''' <summary>A supplier (the main supplier of products that are bought).</summary>
    Public Function glNewSupplier(ByVal oClientInfo As ClientInfo) As Integer
        Dim lSupplierID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdSuppliers")
        mlExec(oClientInfo, "INSERT INTO tdSuppliers (SupplierID, CurrUnit) VALUES (@p0, 'EUR')", lSupplierID)
        Return lSupplierID
    End Function

    ''' <summary>A value of the customer database.</summary>
    Public Function gvPPSValue(ByVal oClientInfo As ClientInfo, ByVal sSql As String, ByVal ParamArray avValues() As Object) As Object
        Return DataParams.gvntGetParamValue(oClientInfo, sSql, PublicEnums.glDataSourceCustomer, Nothing, avValues)
    End Function

    Public Function gcPPSValue(ByVal oClientInfo As ClientInfo, ByVal sSql As String, ByVal ParamArray avValues() As Object) As Decimal
        Return dorrador.Sys.Tools.DataTypeFunctions.gcCCur(gvPPSValue(oClientInfo, sSql, avValues))
    End Function

End Module

''' <summary>Sales orders of the production-order tests.</summary>
Public Module PPSSalesTestData

    ''' <summary>A sales order type that hands its positions to production (StateOutput 1).</summary>
    Public Function glNewSalesOrderType(ByVal oClientInfo As ClientInfo, ByVal bIsOffer As Boolean) As Integer
        Dim lOrderType As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderTypes") + 900
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tdSalesOrderTypes (OrderType, OrderTypeDesc, StateOutput, IsOffer) VALUES (@p0, 'Auftrag', @p1, @p2)", PublicEnums.glDataSourceCustomer,
                                  lOrderType, If(bIsOffer, 0, 1), If(bIsOffer, -1, 0))
        Return lOrderType
    End Function

    ''' <summary>A new (unsaved) sales order of the type with one position: cQuantity of the product, due on dtDelivery.</summary>
    Public Function goNewSalesOrder(ByVal oClientInfo As ClientInfo, ByVal lOrderType As Integer, ByVal lProductID As Integer, ByVal cQuantity As Decimal, ByVal dtDelivery As Date) As dorrador.BusinessTasks.Sales.Orders.SalesOrder
        Dim oOrder As dorrador.BusinessTasks.Sales.Orders.SalesOrder = dorrador.BusinessTasks.Sales.Orders.SalesOrderMethods.goCreateSalesOrder2(oClientInfo, lOrderType, "", 0, False)
        Dim oPos As New dorrador.BusinessTasks.Sales.Orders.SalesOrderPos
        oPos.oMember.Prop("Quantity") = cQuantity
        dorrador.BusinessTasks.Sales.Orders.SalesOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, lProductID, True)
        dorrador.BusinessTasks.Sales.Orders.SalesOrderPosMethods.gbSetDeliveryDate(oClientInfo, oOrder, oPos, dtDelivery)
        oOrder.Positions.bAdd(oPos)
        Return oOrder
    End Function

End Module
