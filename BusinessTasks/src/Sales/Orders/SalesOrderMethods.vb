Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Namespace Global.dorrador.BusinessTasks.Sales.Orders

    ''' <summary>Loading and saving sales orders over tdSalesOrders, tdSalesOrderPos, tdSalesOrderPosVar, tdSalesOrderPayments.</summary>
    Public Class SalesOrderTools

        Friend Shared Function gbLoadOrder(ByVal oClientInfo As ClientInfo, ByVal oOrder As SalesOrder, ByVal lOrderID As Integer) As Boolean
            Dim rs As Recordset = RowStore.grsSelect(oClientInfo, "tdSalesOrders", "OrderID", lOrderID, "")
            If rs.EOF Then Return False
            oOrder.oMember = New DynamicObject
            RowStore.gReadRow(rs, oOrder.oMember)
            oOrder.Positions = New SalesOrderItems(Of SalesOrderPos)
            rs = RowStore.grsSelect(oClientInfo, "tdSalesOrderPos", "OrderID", lOrderID, "PosNumber, OrderPosID")
            While Not rs.EOF
                Dim oPos As New SalesOrderPos
                RowStore.gReadRow(rs, oPos.oMember)
                oPos.oMember.Prop("PosDeleted") = 0
                oOrder.Positions.bAdd(oPos)
                rs.MoveNext()
            End While
            For Each oPos As SalesOrderPos In oOrder.Positions
                rs = RowStore.grsSelect(oClientInfo, "tdSalesOrderPosVar", "OrderPosID", oPos.oMember.lProp("OrderPosID"), "PosVarID")
                While Not rs.EOF
                    Dim oVar As New SalesOrderPosVar
                    RowStore.gReadRow(rs, oVar.oMember)
                    oPos.Variants.bAdd(oVar)
                    rs.MoveNext()
                End While
            Next
            oOrder.Payments = New SalesOrderItems(Of SalesOrderPayment)
            rs = RowStore.grsSelect(oClientInfo, "tdSalesOrderPayments", "OrderID", lOrderID, "PaymentID")
            While Not rs.EOF
                Dim oPayment As New SalesOrderPayment
                RowStore.gReadRow(rs, oPayment.oMember)
                oOrder.Payments.bAdd(oPayment)
                rs.MoveNext()
            End While
            gLoadPrintValues(oClientInfo, oOrder)
            Return True
        End Function

        ''' <summary>
        ''' Values the order's printout shows beside its columns: the address of the order (AddressID, else
        ''' the customer's) as Name1, Name2, Street, PostalCode, City, Country, Language; the description of
        ''' the order type (OrderTypeDesc); each position's total
        ''' PriceS (quantity × price); the taxes per tax key (TaxKey, TaxRate of the positions, rounded to 2).
        ''' </summary>
        Friend Shared Sub gLoadPrintValues(ByVal oClientInfo As ClientInfo, ByVal oOrder As SalesOrder)
            Dim o As DynamicObject = oOrder.oMember
            Dim lAddressID As Integer = o.lProp("AddressID")
            If lAddressID = 0 Then lAddressID = DataTypeFunctions.glCInt(DataParams.gvntGetParamValue(oClientInfo, "SELECT AddressID FROM tdCustomers WHERE CustomerID=@p0", PublicEnums.wfEnumDataSources.wfDataSourceDefault, 0, o.lProp("CustomerID")))
            If lAddressID <> 0 Then
                Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT Name1, Name2, Street, PostalCode, City, Country, Language FROM tdAddresses WHERE AddressID=@p0", PublicEnums.wfEnumDataSources.wfDataSourceDefault, lAddressID)
                If Not rs.EOF Then
                    For Each sName As String In New String() {"Name1", "Name2", "Street", "PostalCode", "City", "Country", "Language"}
                        If o.sProp(sName) = "" Then o.Prop(sName) = rs(sName).sValue
                    Next
                End If
            End If
            If o.sProp("OrderTypeDesc") = "" Then o.Prop("OrderTypeDesc") = DataTypeFunctions.gsCStr(DataParams.gvntGetParamValue(oClientInfo, "SELECT OrderTypeDesc FROM tdSalesOrderTypes WHERE OrderType=@p0", PublicEnums.wfEnumDataSources.wfDataSourceDefault, "", o.lProp("OrderType")))
            oOrder.Taxes = New SalesOrderItems(Of SalesOrderTax)
            For Each oPos As SalesOrderPos In oOrder.Positions
                Dim p As DynamicObject = oPos.oMember
                If Not p.bPropExists("PriceS") Then p.Prop("PriceS") = p.cProp("Quantity") * p.cProp("Price")
                If p.lProp("PosDeleted") = 0 AndAlso (p.lProp("PosType") = 1 OrElse p.lProp("PosType") = 2) Then
                    Dim oTax As SalesOrderTax = Nothing
                    For Each oLine As SalesOrderTax In oOrder.Taxes
                        If oLine.lTaxKey = p.lProp("TaxKey") Then oTax = oLine
                    Next
                    If oTax Is Nothing Then
                        oTax = New SalesOrderTax
                        oTax.lTaxKey = p.lProp("TaxKey")
                        oTax.cTaxRate = p.cProp("TaxRate")
                        oOrder.Taxes.bAdd(oTax)
                    End If
                    oTax.cTaxBase += p.cProp("PriceS")
                    oTax.cTaxValue = Math.Round(oTax.cTaxBase * oTax.cTaxRate / 100D, 2, MidpointRounding.AwayFromZero)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Writes the order: a new order (OrderID 0) gets its ID, which is also its number;
        ''' positions, variant lines and payments are written anew (deleted positions left out), each
        ''' position with its base quantity and internal turnover (quantity × price), the order with its sum.
        ''' </summary>
        Friend Shared Function glSaveOrder(ByVal oClientInfo As ClientInfo, ByVal oOrder As SalesOrder) As Integer
            Dim o As DynamicObject = oOrder.oMember
            Dim lOrderID As Integer = o.lProp("OrderID")
            Dim cSum As Decimal = 0
            Dim lPosNumber As Integer = 0

            o.Prop("Message") = ""
            If lOrderID = 0 Then
                lOrderID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrders")
                o.Prop("OrderID") = lOrderID
                o.Prop("OrderNumber") = CStr(lOrderID)
                o.Prop("CreationDate") = Date.Today
                o.Prop("UserName") = oClientInfo.oClientProperties.sCurrentUser
                If Not DataTypeFunctions.gbDate(o.vntProp("BookingDate")) Then o.Prop("BookingDate") = oClientInfo.oClientProperties.dtBookingDate
                If o.bPropExists("DivisionNr") = False Then o.Prop("DivisionNr") = oClientInfo.oClientProperties.lDivisionNr
            Else
                RowStore.glDelete(oClientInfo, "tdSalesOrderPosVar", "OrderID", lOrderID)
                RowStore.glDelete(oClientInfo, "tdSalesOrderPos", "OrderID", lOrderID)
                RowStore.glDelete(oClientInfo, "tdSalesOrderPayments", "OrderID", lOrderID)
                RowStore.glDelete(oClientInfo, "tdSalesOrders", "OrderID", lOrderID)
            End If

            For Each oPos As SalesOrderPos In oOrder.Positions
                Dim p As DynamicObject = oPos.oMember
                If p.lProp("PosDeleted") = 0 Then
                    lPosNumber += 1
                    If p.lProp("OrderPosID") = 0 Then p.Prop("OrderPosID") = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderPos")
                    p.Prop("OrderID") = lOrderID
                    p.Prop("PosNumber") = lPosNumber
                    If p.cProp("UnitConversion") = 0 Then p.Prop("UnitConversion") = 1
                    p.Prop("BaseQuantity") = p.cProp("Quantity") * p.cProp("UnitConversion")
                    p.Prop("InternalTurnover") = p.cProp("Quantity") * p.cProp("Price")
                    cSum += p.cProp("InternalTurnover")
                    RowStore.gInsert(oClientInfo, "tdSalesOrderPos", p)
                    For Each oVar As SalesOrderPosVar In oPos.Variants
                        If oVar.oMember.lProp("PosVarID") = 0 Then oVar.oMember.Prop("PosVarID") = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderPosVar")
                        oVar.oMember.Prop("OrderPosID") = p.lProp("OrderPosID")
                        oVar.oMember.Prop("OrderID") = lOrderID
                        RowStore.gInsert(oClientInfo, "tdSalesOrderPosVar", oVar.oMember)
                    Next
                End If
            Next
            For Each oPayment As SalesOrderPayment In oOrder.Payments
                If oPayment.oMember.lProp("PaymentID") = 0 Then oPayment.oMember.Prop("PaymentID") = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderPayments")
                oPayment.oMember.Prop("OrderID") = lOrderID
                RowStore.gInsert(oClientInfo, "tdSalesOrderPayments", oPayment.oMember)
            Next
            o.Prop("OrderSum") = cSum
            RowStore.gInsert(oClientInfo, "tdSalesOrders", o)
            Return lOrderID
        End Function

        ''' <summary>The order as its save's after-event sees it: the same header, payments and positions, less the deleted positions.</summary>
        Friend Shared Function goWithoutDeleted(ByVal oOrder As SalesOrder) As SalesOrder
            Dim oSaved As New SalesOrder With {.oMember = oOrder.oMember, .Payments = oOrder.Payments, .Taxes = oOrder.Taxes}
            For Each oPos As SalesOrderPos In oOrder.Positions
                If oPos.oMember.lProp("PosDeleted") = 0 Then oSaved.Positions.bAdd(oPos)
            Next
            Return oSaved
        End Function

        ''' <summary>Hands an event handler's refusal or message on: into the order's "Message" and the client's errors.</summary>
        Friend Shared Sub gSetEventMessage(ByVal oClientInfo As ClientInfo, ByVal oOrder As SalesOrder, ByVal sMessage As String)
            If sMessage Is Nothing OrElse sMessage = "" Then Return
            oOrder.oMember.Prop("Message") = sMessage
            If Not oClientInfo.oErrors.sErrText.Contains(sMessage) Then oClientInfo.oErrors.bAdd(0, sMessage, "", PublicEnums.wfEnumErrorTypes.wfAppError)
        End Sub
    End Class

    ''' <summary>Creating sales orders.</summary>
    Public Class SalesOrderMethods

        ''' <summary>
        ''' Sorts the order's positions by the position property sOrderField (as numbers when bNumSort,
        ''' else as text); equal values keep their order.
        ''' </summary>
        Public Shared Function gbSortPos(ByVal oClientInfo As ClientInfo, ByVal oOrder As SalesOrder, ByVal sOrderField As String, ByVal bNumSort As Boolean) As Boolean
            Dim colPositions As New List(Of SalesOrderPos)(oOrder.Positions)
            Dim colSorted As List(Of SalesOrderPos)
            If sOrderField Is Nothing OrElse sOrderField.Trim() = "" Then Return False
            If bNumSort Then
                colSorted = colPositions.OrderBy(Function(oPos) oPos.oMember.dProp(sOrderField.Trim())).ToList()
            Else
                colSorted = colPositions.OrderBy(Function(oPos) oPos.oMember.sProp(sOrderField.Trim()), StringComparer.CurrentCultureIgnoreCase).ToList()
            End If
            oOrder.Positions = New SalesOrderItems(Of SalesOrderPos)
            For Each oPos As SalesOrderPos In colSorted
                oOrder.Positions.bAdd(oPos)
            Next
            Return True
        End Function

        ''' <summary>
        ''' A new, unsaved order of type lOrderType copied from the order sSourceOrderID (header, positions,
        ''' variant lines, payments, all with new IDs; the source's customer values kept): the customer lCustomerID
        ''' taken with its defaults when given; booking date today's booking date. With
        ''' bAddNewPos an empty entry line leads the positions.
        ''' </summary>
        Public Shared Function goCreateSalesOrder2(ByVal oClientInfo As ClientInfo, ByVal lOrderType As Integer, ByVal sSourceOrderID As String, ByVal lCustomerID As Integer, ByVal bAddNewPos As Boolean, Optional ByVal lDivisionNr As Integer = 0, Optional ByVal bPreserveCustomer As Boolean = False) As SalesOrder
            Dim oOrder As New SalesOrder
            Dim oSource As New SalesOrder

            If DataTypeFunctions.glCInt(sSourceOrderID) <> 0 AndAlso oSource.gbLoad(oClientInfo, DataTypeFunctions.glCInt(sSourceOrderID)) Then
                oOrder.oMember.gbNew(oSource.oMember)
                For Each oSourcePos As SalesOrderPos In oSource.Positions
                    Dim oPos As New SalesOrderPos
                    oPos.oMember.gbNew(oSourcePos.oMember)
                    oPos.oMember.Prop("OrderPosID") = 0
                    For Each oSourceVar As SalesOrderPosVar In oSourcePos.Variants
                        Dim oVar As New SalesOrderPosVar
                        oVar.oMember.gbNew(oSourceVar.oMember)
                        oVar.oMember.Prop("PosVarID") = 0
                        oPos.Variants.bAdd(oVar)
                    Next
                    oOrder.Positions.bAdd(oPos)
                Next
                For Each oSourcePayment As SalesOrderPayment In oSource.Payments
                    Dim oPayment As New SalesOrderPayment
                    oPayment.oMember.gbNew(oSourcePayment.oMember)
                    oPayment.oMember.Prop("PaymentID") = 0
                    oOrder.Payments.bAdd(oPayment)
                Next
            End If
            oOrder.oMember.Prop("OrderID") = 0
            oOrder.oMember.Prop("OrderNumber") = ""
            oOrder.oMember.Prop("OrderType") = lOrderType
            oOrder.oMember.Prop("OrderState") = 0
            oOrder.oMember.Prop("BookingDate") = oClientInfo.oClientProperties.dtBookingDate
            If lDivisionNr <> 0 Then oOrder.oMember.Prop("DivisionNr") = lDivisionNr
            If lCustomerID <> 0 Then
                SalesOrderMethods2.gbSetCustomer(oClientInfo, oOrder, lCustomerID)
            End If
            If bAddNewPos Then
                Dim oNewPos As New SalesOrderPos
                oNewPos.oMember.Prop("OrderPosID") = 0
                oNewPos.oMember.Prop("PosType") = 1
                oNewPos.oMember.Prop("PosDeleted") = 0
                Dim oPositions As New SalesOrderItems(Of SalesOrderPos)
                oPositions.bAdd(oNewPos)
                For Each oPos As SalesOrderPos In oOrder.Positions
                    oPositions.bAdd(oPos)
                Next
                oOrder.Positions = oPositions
            End If
            Return oOrder
        End Function
    End Class

    ''' <summary>Changing an order's customer, currency, price type and payment.</summary>
    Public Class SalesOrderMethods2

        ''' <summary>Sets the customer and takes its defaults (price type, currency, conditions, representative, payment).</summary>
        Public Shared Function gbSetCustomer(ByVal oClientInfo As ClientInfo, ByVal oOrder As SalesOrder, ByVal lCustomerID As Integer) As Boolean
            Dim rs As Recordset = RowStore.grsSelect(oClientInfo, "tdCustomers", "CustomerID", lCustomerID, "")
            If rs.EOF Then Return False
            With oOrder.oMember
                .Prop("CustomerID") = lCustomerID
                .Prop("CustomerNumber") = rs.Fields("CustomerNumber").sValue
                .Prop("Matchcode") = rs.Fields("Matchcode").sValue
                .Prop("CustomerGroup") = rs.Fields("CustomerGroup").sValue
                .Prop("PriceType") = rs.Fields("PriceType").lValue
                .Prop("CurrUnit") = rs.Fields("CurrencyUnit").sValue
                .Prop("ShipmentCondition") = rs.Fields("ShipmentCondition").lValue
                .Prop("DeliveryCondition") = rs.Fields("DeliveryCondition").lValue
                .Prop("RepresentativeID") = rs.Fields("RepresentativeID").lValue
                .Prop("RepresentativeGroup") = rs.Fields("RepresentativeGroup").sValue
            End With
            Return gbSetPayment(oClientInfo, oOrder, rs.Fields("PaymentConditions").lValue)
        End Function

        ''' <summary>
        ''' Sets the order's currency and converts the position prices into it at the rates of the
        ''' order's booking date (Currencies.gdCurrRate). False, and nothing changed, when either
        ''' currency has no rate.
        ''' </summary>
        Public Shared Function gbChangeCurrency(ByVal oClientInfo As ClientInfo, ByVal oOrder As SalesOrder, ByVal sCurrUnit As String) As Boolean
            Dim dtDate As Date = oOrder.oMember.dtProp("BookingDate")
            Dim cRateOld As Decimal = Sys.Main.Currencies.gdCurrRate(oClientInfo, dtDate, oOrder.oMember.sProp("CurrUnit"))
            Dim cRateNew As Decimal = Sys.Main.Currencies.gdCurrRate(oClientInfo, dtDate, sCurrUnit)
            If cRateOld = 0 Or cRateNew = 0 Then Return False
            For Each oPos As SalesOrderPos In oOrder.Positions
                oPos.oMember.Prop("Price") = Math.Round(oPos.oMember.cProp("Price") * cRateOld / cRateNew, 4, MidpointRounding.AwayFromZero)
            Next
            oOrder.oMember.Prop("CurrUnit") = sCurrUnit
            Return True
        End Function

        ''' <summary>
        ''' Sets the order's price type (wfNetPriceType: 0 net, else gross); between net and gross the
        ''' position prices are converted with each position's tax rate (TaxRate in percent).
        ''' </summary>
        Public Shared Function gbChangePriceType(ByVal oClientInfo As ClientInfo, ByVal oOrder As SalesOrder, ByVal lPriceType As Integer) As Boolean
            Dim bGross As Boolean = (lPriceType <> 0)
            If bGross <> (oOrder.oMember.lProp("PriceType") <> 0) Then
                For Each oPos As SalesOrderPos In oOrder.Positions
                    Dim cFactor As Decimal = 1D + oPos.oMember.cProp("TaxRate") / 100D
                    oPos.oMember.Prop("Price") = Math.Round(If(bGross, oPos.oMember.cProp("Price") * cFactor, oPos.oMember.cProp("Price") / cFactor), 4, MidpointRounding.AwayFromZero)
                Next
            End If
            oOrder.oMember.Prop("PriceType") = lPriceType
            Return True
        End Function

        ''' <summary>Sets the payment condition of the order's payment (a payment line is added when there is none).</summary>
        Public Shared Function gbSetPayment(ByVal oClientInfo As ClientInfo, ByVal oOrder As SalesOrder, ByVal lPaymentCondition As Integer) As Boolean
            If oOrder.Payments.lCount = 0 Then oOrder.Payments.bAdd(New SalesOrderPayment)
            oOrder.Payments.oItem(0).oMember.Prop("PaymentCondition") = lPaymentCondition
            Return True
        End Function
    End Class

    ''' <summary>Saving sales orders.</summary>
    Public Class SalesOrderMethodsT

        ''' <summary>
        ''' Saves the order and returns its OrderID (0 if it could not be saved). The handlers' refusal or
        ''' message (before or after event; the after event gets the order without its deleted positions)
        ''' is in oMember "Message" and the client's errors.
        ''' </summary>
        Public Shared Function glSaveSalesOrder(ByVal oClientInfo As ClientInfo, ByVal oOrder As SalesOrder, Optional ByVal bRaiseEvents As Boolean = True) As Integer
            Dim sMessage As String = ""
            If bRaiseEvents AndAlso Not Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "Save", "", oOrder, sMessage) Then
                SalesOrderTools.gSetEventMessage(oClientInfo, oOrder, sMessage)
                Return 0
            End If
            Dim lOrderID As Integer = SalesOrderTools.glSaveOrder(oClientInfo, oOrder)
            If bRaiseEvents Then Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "Save", "", SalesOrderTools.goWithoutDeleted(oOrder), sMessage)
            SalesOrderTools.gSetEventMessage(oClientInfo, oOrder, sMessage)
            Return lOrderID
        End Function

        ''' <summary>
        ''' Deletes the order with its positions, variant lines and payments. The before event
        ''' (SalesOrder/Delete, with the order) may refuse; its message is then in oMember "Message".
        ''' </summary>
        Public Shared Function gbDeleteSalesOrder(ByVal oClientInfo As ClientInfo, ByVal oOrder As SalesOrder, Optional ByVal bRaiseEvents As Boolean = True) As Boolean
            Dim sMessage As String = ""
            Dim lOrderID As Integer = oOrder.oMember.lProp("OrderID")
            If bRaiseEvents AndAlso Not Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "Delete", "", oOrder, sMessage) Then
                oOrder.oMember.Prop("Message") = sMessage
                Return False
            End If
            RowStore.glDelete(oClientInfo, "tdSalesOrderPosVar", "OrderID", lOrderID)
            RowStore.glDelete(oClientInfo, "tdSalesOrderPos", "OrderID", lOrderID)
            RowStore.glDelete(oClientInfo, "tdSalesOrderPayments", "OrderID", lOrderID)
            RowStore.glDelete(oClientInfo, "tdSalesOrders", "OrderID", lOrderID)
            If bRaiseEvents Then Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "Delete", "", oOrder, sMessage)
            Return True
        End Function
    End Class

    ''' <summary>Changing order positions.</summary>
    Public Class SalesOrderPosMethods

        ''' <summary>
        ''' Marks a position deleted (the next save leaves it out). The before event
        ''' (SalesOrderPos/Delete, with the position as "SalesOrderPos" of a DynamicObject) may refuse;
        ''' its refusal or message (before or after event) is then in the order's oMember "Message" and the client's errors.
        ''' </summary>
        Public Shared Function gbDeletePosition(ByVal oClientInfo As ClientInfo, ByVal oOrder As SalesOrder, ByVal oPos As SalesOrderPos) As Boolean
            Dim sMessage As String = ""
            Dim oParam As New DynamicObject
            oParam.Prop("SalesOrderPos") = oPos
            oParam.Prop("SalesOrder") = oOrder
            If Not Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPos", "Delete", "", oParam, sMessage) Then
                SalesOrderTools.gSetEventMessage(oClientInfo, oOrder, sMessage)
                Return False
            End If
            oPos.oMember.Prop("PosDeleted") = -1
            Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderPos", "Delete", "", oParam, sMessage)
            SalesOrderTools.gSetEventMessage(oClientInfo, oOrder, sMessage)
            Return True
        End Function

        ''' <summary>Sets the position's product from tdProducts: number, name, base unit (factor 1), quantity decimals; the price stays.</summary>
        Public Shared Function gbSetProduct(ByVal oClientInfo As ClientInfo, ByVal oOrder As SalesOrder, ByVal oPos As SalesOrderPos, ByVal lProductID As Integer, ByVal bNewPos As Boolean) As Boolean
            Dim rs As Recordset = RowStore.grsSelect(oClientInfo, "tdProducts", "ProductID", lProductID, "")
            If rs.EOF Then Return False
            With oPos.oMember
                .Prop("ProductID") = lProductID
                .Prop("ProductNumber") = rs.Fields("ProductNumber").sValue
                .Prop("Name1") = rs.Fields("Name1").sValue
                .Prop("Unit") = rs.Fields("BaseUnit").sValue
                .Prop("UnitConversion") = 1
                .Prop("QuantityDecimals") = rs.Fields("BaseDecimals").lValue
                .Prop("ProductType") = rs.Fields("ProductType").lValue
                .Prop("BaseQuantity") = .cProp("Quantity")
            End With
            Return True
        End Function

        Public Shared Function gbSetDeliveryDate(ByVal oClientInfo As ClientInfo, ByVal oOrder As SalesOrder, ByVal oPos As SalesOrderPos, ByVal dtDate As Date) As Boolean
            oPos.oMember.Prop("DeliveryDate") = dtDate
            Return True
        End Function
    End Class

End Namespace
