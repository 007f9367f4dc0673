Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Namespace Global.dorrador.BusinessTasks.Purchase.Orders

    Partial Public Class PurchaseOrderMethods

        ''' <summary>
        ''' Makes lSupplierID the order's supplier, with the supplier's address and currency.
        ''' </summary>
        Public Shared Function gbSetSupplier(ByVal oClientInfo As ClientInfo, ByVal oOrder As PurchaseOrder, ByVal lSupplierID As Integer) As Boolean
            Dim rs As Recordset

            ' An unknown supplier ID adds a translated error to oClientInfo.oErrors and returns
            ' False before anything is set, so the order keeps its previous supplier, address and
            ' currency.
            rs = BTDataAccess.grsQuery(oClientInfo, "SELECT * FROM tdSuppliers WHERE SupplierID=@p0", lSupplierID)
            If rs.EOF Then
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der Lieferant ist nicht vorhanden:") & lSupplierID)
                Return False
            End If
            ' SupplierID, AddressID and CurrUnit all come from the same tdSuppliers row.
            ' gbSetProduct reads SupplierID and CurrUnit from here for its price lookup, so set
            ' the supplier before products are priced.
            oOrder.oMember.set_Prop("SupplierID", lSupplierID)
            oOrder.oMember.set_Prop("AddressID", rs("AddressID").lValue)
            oOrder.oMember.set_Prop("CurrUnit", rs("CurrUnit").sValue)
            Return True
        End Function

    End Class

    Public Class PurchaseOrderMethods2

        ''' <summary>
        ''' A new order of type lOrderType for the supplier. sCopyOrderID is the order to copy
        ''' from; empty gives an order without positions.
        ''' </summary>
        Public Shared Function goCreatePurchaseOrder(ByVal oClientInfo As ClientInfo, ByVal lOrderType As Integer, ByVal sCopyOrderID As String, ByVal lSupplierID As Integer, ByVal bWithPositions As Boolean) As PurchaseOrder
            Dim oOrder As New PurchaseOrder

            ' gbNew replaces oMember and Positions, so it must run first. The order type and
            ' supplier are then written into that fresh oMember.
            oOrder.gbNew(oClientInfo)
            ' On an unknown type, the order is returned without type or supplier. The failure
            ' shows only in oClientInfo.oErrors, not in the result.
            If Not oOrder.gbInitOrderType(oClientInfo, CType(lOrderType, PurchaseOrder.PurchaseOrderTypeConstants)) Then Return oOrder
            ' Supplier 0 leaves the order without a supplier, and glSavePurchaseOrder then refuses
            ' it. A failing gbSetSupplier likewise only adds to oErrors.
            If lSupplierID <> 0 Then PurchaseOrderMethods.gbSetSupplier(oClientInfo, oOrder, lSupplierID)
            Return oOrder
        End Function

    End Class

    Partial Public Class PurchaseOrderTools

        ''' <summary>
        ''' The position number after sLast: "" gives "1", "4" gives "5"; a non-numeric number
        ''' gets ".1" appended.
        ''' </summary>
        Public Shared Function gsGetNextPositionNumber(ByVal sLast As String) As String
            Dim lLast As Integer

            ' Empty or blank input starts the numbering at "1".
            If sLast.Trim() = "" Then Return "1"
            ' Surrounding blanks are dropped, so " 4 " gives "5". A value outside Integer range
            ' fails TryParse and takes the suffix path.
            If Integer.TryParse(sLast.Trim(), lLast) Then Return CStr(lLast + 1)
            ' Non-integer input keeps its untrimmed text. "3a" gives "3a.1", and "2.1" gives
            ' "2.1.1" because integer parsing rejects the decimal point.
            Return sLast & ".1"
        End Function

    End Class

    Public Class PurchaseOrderPosMethods

        ''' <summary>
        ''' Puts the product into the position: unit = base unit, text = product description,
        ''' and with bSetPrice the supplier's price.
        ''' </summary>
        Public Shared Function gbSetProduct(ByVal oClientInfo As ClientInfo, ByVal oOrder As PurchaseOrder, ByVal oPos As PurchaseOrderPos, ByVal lProductID As Integer, ByVal bSetPrice As Boolean) As Boolean
            Dim rs As Recordset

            rs = BTDataAccess.grsQuery(oClientInfo, "SELECT ProductNumber, Matchcode, BaseUnit FROM tdProducts WHERE ProductID=@p0", lProductID)
            If rs.EOF Then
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der Artikel ist nicht vorhanden:") & lProductID)
                Return False
            End If
            ' Unit is reset to the base unit with conversion 1, which undoes any earlier
            ' gbSetProductUnit. Call gbSetProductUnit after this to use another unit.
            oPos.oMember.set_Prop("ProductID", lProductID)
            oPos.oMember.set_Prop("BaseUnit", rs("BaseUnit").sValue)
            oPos.oMember.set_Prop("Unit", rs("BaseUnit").sValue)
            oPos.oMember.set_Prop("UnitConversion", 1D)
            ' The position text is taken from the product's Matchcode column.
            oPos.oMember.set_Prop("PosText", rs("Matchcode").sValue)
            If bSetPrice Then
                ' The lookup uses the position's current Quantity (1 only when none is stored),
                ' the order's supplier and currency, today's date and 4 decimals. A position from
                ' PurchaseOrderPos.gbNew has Quantity 0, so only price rows with MinQuantity 0 or
                ' below match; with no match the price is 0.
                oPos.oMember.set_Prop("Price", Prices.PurchasePrices.gcGetProductPrice(oClientInfo, oOrder.oMember.lProp("SupplierID", 0), lProductID, oPos.oMember.cProp("Quantity", 1), oOrder.oMember.sProp("CurrUnit", ""), False, Date.Today, 0, 4, 0, "", -1))
            End If
            Return True
        End Function

        ''' <summary>
        ''' Sets the position's unit with its conversion into the base unit.
        ''' </summary>
        Public Shared Function gbSetProductUnit(ByVal oClientInfo As ClientInfo, ByVal oOrder As PurchaseOrder, ByVal oPos As PurchaseOrderPos, ByVal sUnit As String) As Boolean
            Dim cConversion As Decimal
            Dim cBase As Decimal
            Dim sBaseUnit As String = ""

            ' An empty unit leaves Unit and UnitConversion unchanged and still reports success.
            If sUnit = "" Then Return True
            ' The conversion is asked for one unit of sUnit. Of the ByRef results, only
            ' cConversion is stored.
            Base.ProductUnits.ProductUnit.gbConvertToBaseUnit(oClientInfo, 1D, sUnit, oPos.oMember.lProp("ProductID", 0), cBase, sBaseUnit, cConversion)
            oPos.oMember.set_Prop("Unit", sUnit)
            ' glSavePurchaseOrder multiplies Quantity by this factor for BaseQuantity. For
            ' example, 3 of a unit with conversion 12 stores BaseQuantity 36.
            oPos.oMember.set_Prop("UnitConversion", cConversion)
            Return True
        End Function

    End Class

    Public Class PurchaseOrderMethodsT

        ''' <summary>
        ''' Writes a new order with its positions and variant lines in one transaction and
        ''' returns its ID. On failure 0 is returned and the reason is in oMember("Message").
        ''' </summary>
        Public Shared Function glSavePurchaseOrder(ByVal oClientInfo As ClientInfo, ByVal oOrder As PurchaseOrder, ByVal bRaiseEvents As Boolean) As Integer
            Dim lOrderID As Integer
            Dim lPosID As Integer
            Dim oPos As PurchaseOrderPos
            Dim oVar As PurchaseOrderPosVar
            Dim cBaseQuantity As Decimal

            ' A missing or zero supplier fails before any transaction or ID is taken. The reason
            ' goes into Message, not oErrors.
            If oOrder.oMember.lProp("SupplierID", 0) = 0 Then
                oOrder.oMember.set_Prop("Message", Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Bestellung hat keinen Lieferanten."))
                Return 0
            End If
            Try
                ' All inserts below run inside this transaction, and the Catch rolls them back
                ' together.
                oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
                ' IDs are drawn per table from RecordID. Each position and each variant line draws
                ' its own.
                lOrderID = RecordID.glGetNextRecordID(oClientInfo, "tdPurchaseOrders")
                ' The order's sum as the sales order keeps it: quantity × price of the positions.
                Dim cOrderSum As Decimal = oOrder.Positions.Cast(Of PurchaseOrderPos).Sum(Function(p) p.oMember.cProp("Quantity", 0) * p.oMember.cProp("Price", 0))
                ' OrderNumber comes from BaseNumberFormat for PurchaseOrders. Missing head values
                ' fall back to defaults: OrderType to 2 and the dates to today. CreationUser and
                ' CreationDate come from the session and the clock, not from oMember.
                BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdPurchaseOrders (OrderID, OrderNumber, OrderType, OrderState, SupplierID, AddressID, OrderDate, BookingDate, DivisionNr, CurrUnit, CreationUser, CreationDate, OrderSum) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12)",
                                       lOrderID, Sys.Main.BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "PurchaseOrders"), oOrder.oMember.lProp("OrderType", 2), oOrder.oMember.lProp("OrderState", 0),
                                       oOrder.oMember.lProp("SupplierID", 0), oOrder.oMember.lProp("AddressID", 0), oOrder.oMember.dtProp("OrderDate", Date.Today), oOrder.oMember.dtProp("BookingDate", Date.Today),
                                       oOrder.oMember.lProp("DivisionNr", 0), oOrder.oMember.sProp("CurrUnit", ""), oClientInfo.oClientProperties.sCurrentUser, Date.Now, cOrderSum)
                ' Positions are inserted in their current list order. PosNumber is stored exactly
                ' as it stands on each position.
                For Each oPos In oOrder.Positions
                    lPosID = RecordID.glGetNextRecordID(oClientInfo, "tdPurchaseOrderPos")
                    ' BaseQuantity is recomputed from Quantity × UnitConversion, so a BaseQuantity
                    ' already kept on the position is not written.
                    cBaseQuantity = oPos.oMember.cProp("Quantity", 0) * oPos.oMember.cProp("UnitConversion", 1)
                    BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdPurchaseOrderPos (OrderPosID, OrderID, PosType, PosNumber, ProductID, Quantity, Unit, BaseQuantity, BaseUnit, UnitConversion, Price, PosText, PPSOrderPosID, PPSOrderID, ExternalProduction) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14)",
                                           lPosID, lOrderID, oPos.oMember.lProp("PosType", 1), oPos.oMember.sProp("PosNumber", ""), oPos.oMember.lProp("ProductID", 0),
                                           oPos.oMember.cProp("Quantity", 0), oPos.oMember.sProp("Unit", ""), cBaseQuantity, oPos.oMember.sProp("BaseUnit", ""),
                                           oPos.oMember.cProp("UnitConversion", 1), oPos.oMember.cProp("Price", 0), oPos.oMember.sProp("PosText", ""),
                                           oPos.oMember.lProp("PPSOrderPosID", 0), oPos.oMember.lProp("PPSOrderID", 0), oPos.oMember.lProp("ExternalProduction", 0))
                    ' The new ID is written back into the position at once. If a later step fails,
                    ' positions keep IDs from this attempt while the head's OrderID stays
                    ' unchanged.
                    oPos.oMember.set_Prop("OrderPosID", lPosID)
                    For Each oVar In oPos.Variants
                        ' Variant lines are written with VariantID, Quantity and BaseQuantity as
                        ' they stand on them. Their BaseQuantity is not recomputed.
                        BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdPurchaseOrderPosVar (OrderPosVarID, OrderPosID, VariantID, Quantity, BaseQuantity) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                               RecordID.glGetNextRecordID(oClientInfo, "tdPurchaseOrderPosVar"), lPosID, oVar.oMember.lProp("VariantID", 0), oVar.oMember.cProp("Quantity", 0), oVar.oMember.cProp("BaseQuantity", 0))
                    Next
                Next
                oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
                ' OrderID is set on the head only after the commit, so a failed save leaves it at
                ' its previous value, which is 0 for an order from gbNew.
                oOrder.oMember.set_Prop("OrderID", lOrderID)
                Return lOrderID
            Catch ex As Exception
                ' The exception text replaces Message and 0 signals failure. The exception does
                ' not reach the caller.
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                oOrder.oMember.set_Prop("Message", ex.Message)
                Return 0
            End Try
        End Function

    End Class

End Namespace
