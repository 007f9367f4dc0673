Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Namespace Global.dorrador.BusinessTasks.Purchase.Orders

    ''' <summary>The tax of one tax key of a purchase order: the positions' total (base), the rate in percent and the tax.</summary>
    Public Class PurchaseOrderTax
        Public lTaxKey As Integer
        Public cTaxRate As Decimal
        Public cTaxBase As Decimal
        Public cTaxValue As Decimal
    End Class

    ''' <summary>The tax lines of a purchase order (0-based).</summary>
    Public Class PurchaseOrderTaxes
        Inherits List(Of PurchaseOrderTax)

        Public Function oItem(ByVal lIndex As Integer) As PurchaseOrderTax
            Return Me(lIndex)
        End Function

        Public ReadOnly Property lCount As Integer
            Get
                Return Count
            End Get
        End Property
    End Class

    Partial Public Class PurchaseOrderTools

        ''' <summary>
        ''' Loads order lOrderID: the columns of its tdPurchaseOrders row as oMember, its positions
        ''' (tdPurchaseOrderPos by PosNumber) with their variant lines (tdPurchaseOrderPosVar). For the
        ''' printout: the address of the order (AddressID, else the supplier's), the order type's description
        ''' (OrderTypeDesc), each position's total
        ''' PriceS (quantity × price), the order's OrderSum when none is stored (the total of PriceS) and the
        ''' taxes per tax key (TaxKey, TaxRate of the positions).
        ''' </summary>
        Public Shared Function gbLoadOrder(ByVal oClientInfo As ClientInfo, ByVal oOrder As PurchaseOrder, ByVal lOrderID As Integer) As Boolean
            Const lDS As Integer = Global.dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDefault
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT * FROM tdPurchaseOrders WHERE OrderID=@p0", lDS, lOrderID)
            If rs.EOF Then Return False
            oOrder.oMember = New DynamicObject
            mReadRow(rs, oOrder.oMember)
            oOrder.Positions = New PurchaseOrderPositions
            rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT * FROM tdPurchaseOrderPos WHERE OrderID=@p0 ORDER BY PosNumber, OrderPosID", lDS, lOrderID)
            Do While Not rs.EOF
                Dim oPos As New PurchaseOrderPos
                mReadRow(rs, oPos.oMember)
                oPos.oMember.Prop("PosDeleted") = 0
                Dim rsVar As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT * FROM tdPurchaseOrderPosVar WHERE OrderPosID=@p0", lDS, oPos.oMember.lProp("OrderPosID"))
                Do While Not rsVar.EOF
                    Dim oVar As New PurchaseOrderPosVar
                    mReadRow(rsVar, oVar.oMember)
                    oPos.Variants.Add(oVar)
                    rsVar.MoveNext()
                Loop
                oOrder.Positions.bAdd(oPos)
                rs.MoveNext()
            Loop

            Dim o As DynamicObject = oOrder.oMember
            Dim lAddressID As Integer = o.lProp("AddressID")
            If lAddressID = 0 Then lAddressID = DataTypeFunctions.glCInt(DataParams.gvntGetParamValue(oClientInfo, "SELECT AddressID FROM tdSuppliers WHERE SupplierID=@p0", lDS, 0, o.lProp("SupplierID")))
            If lAddressID <> 0 Then
                rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT Name1, Name2, Street, PostalCode, City, Country, Language FROM tdAddresses WHERE AddressID=@p0", lDS, lAddressID)
                If Not rs.EOF Then
                    For Each sName As String In New String() {"Name1", "Name2", "Street", "PostalCode", "City", "Country", "Language"}
                        If o.sProp(sName) = "" Then o.Prop(sName) = rs(sName).sValue
                    Next
                End If
            End If
            If o.sProp("OrderTypeDesc") = "" Then o.Prop("OrderTypeDesc") = DataTypeFunctions.gsCStr(DataParams.gvntGetParamValue(oClientInfo, "SELECT OrderTypeDesc FROM tdPurchaseOrderTypes WHERE OrderType=@p0", lDS, "", o.lProp("OrderType")))
            oOrder.Taxes = New PurchaseOrderTaxes
            For Each oPos As PurchaseOrderPos In oOrder.Positions
                Dim p As DynamicObject = oPos.oMember
                If Not p.bPropExists("PriceS") Then p.Prop("PriceS") = p.cProp("Quantity") * p.cProp("Price")
                If p.lProp("PosType") = wfEnumPurchasePosTypes.wfPurchasePosTypeProduct Then
                    Dim oTax As PurchaseOrderTax = oOrder.Taxes.Find(Function(t) t.lTaxKey = p.lProp("TaxKey"))
                    If oTax Is Nothing Then
                        oTax = New PurchaseOrderTax
                        oTax.lTaxKey = p.lProp("TaxKey")
                        oTax.cTaxRate = p.cProp("TaxRate")
                        oOrder.Taxes.Add(oTax)
                    End If
                    oTax.cTaxBase += p.cProp("PriceS")
                    oTax.cTaxValue = Math.Round(oTax.cTaxBase * oTax.cTaxRate / 100D, 2, MidpointRounding.AwayFromZero)
                End If
            Next
            ' An order saved without its sum gets the positions' total.
            If o.vntProp("OrderSum") Is Nothing Then o.Prop("OrderSum") = oOrder.Positions.Cast(Of PurchaseOrderPos).Sum(Function(p) p.oMember.cProp("PriceS"))
            Return True
        End Function

        Private Shared Sub mReadRow(ByVal rs As Recordset, ByVal oMember As DynamicObject)
            For Each oField As Field In rs.Fields
                oMember.Prop(oField.Name) = If(IsDBNull(oField.Value), Nothing, oField.Value)
            Next
        End Sub

    End Class

    Partial Public Class PurchaseOrderMethods

        ''' <summary>
        ''' Sorts the order's positions by the position property sOrderField (as numbers when bNumSort,
        ''' else as text); equal values keep their order.
        ''' </summary>
        Public Shared Function gbSortPos(ByVal oClientInfo As ClientInfo, ByVal oOrder As PurchaseOrder, ByVal sOrderField As String, ByVal bNumSort As Boolean) As Boolean
            Dim colPositions As New List(Of PurchaseOrderPos)
            Dim colSorted As List(Of PurchaseOrderPos)
            If sOrderField Is Nothing OrElse sOrderField.Trim() = "" Then Return False
            For Each oPos As PurchaseOrderPos In oOrder.Positions
                colPositions.Add(oPos)
            Next
            If bNumSort Then
                colSorted = colPositions.OrderBy(Function(oPos) oPos.oMember.dProp(sOrderField.Trim())).ToList()
            Else
                colSorted = colPositions.OrderBy(Function(oPos) oPos.oMember.sProp(sOrderField.Trim()), StringComparer.CurrentCultureIgnoreCase).ToList()
            End If
            oOrder.Positions = New PurchaseOrderPositions
            For Each oPos As PurchaseOrderPos In colSorted
                oOrder.Positions.bAdd(oPos)
            Next
            Return True
        End Function

    End Class

End Namespace
