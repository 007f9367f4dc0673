Imports System.Collections.Generic
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Namespace Global.dorrador.BusinessTasks.Sales.Orders

    ''' <summary>A row object: the columns of its table row as properties of oMember.</summary>
    Public MustInherit Class SalesOrderItem
        Public oMember As New DynamicObject
    End Class

    ''' <summary>A 0-based list of order items (positions, variants, payments).</summary>
    Public Class SalesOrderItems(Of T As SalesOrderItem)
        Implements IEnumerable(Of T)

        Private mcolItems As New List(Of T)

        Default Public ReadOnly Property Item(ByVal lIndex As Integer) As T
            Get
                Return mcolItems(lIndex)
            End Get
        End Property

        Public Function oItem(ByVal lIndex As Integer) As T
            Return mcolItems(lIndex)
        End Function

        Public ReadOnly Property lCount As Integer
            Get
                Return mcolItems.Count
            End Get
        End Property

        Public Function bAdd(ByVal oNewItem As T) As Boolean
            mcolItems.Add(oNewItem)
            Return True
        End Function

        ''' <summary>Removes the item at lIndex; False if there is none.</summary>
        Public Function bRemove(ByVal lIndex As Integer) As Boolean
            If lIndex < 0 OrElse lIndex >= mcolItems.Count Then Return False
            mcolItems.RemoveAt(lIndex)
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return mcolItems.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mcolItems.GetEnumerator()
        End Function
    End Class

    ''' <summary>A variant line of a position (tdSalesOrderPosVar).</summary>
    Public Class SalesOrderPosVar
        Inherits SalesOrderItem
    End Class

    ''' <summary>A payment line of the order (tdSalesOrderPayments).</summary>
    Public Class SalesOrderPayment
        Inherits SalesOrderItem
    End Class

    ''' <summary>A position of the order (tdSalesOrderPos) with its variant lines.</summary>
    Public Class SalesOrderPos
        Inherits SalesOrderItem

        Public Variants As New SalesOrderItems(Of SalesOrderPosVar)

        ''' <summary>Detaches the position from its variant combination (variant and its lines).</summary>
        Public Sub gClearCombinations()
            oMember.Prop("VariantID") = 0
            Variants = New SalesOrderItems(Of SalesOrderPosVar)
        End Sub
    End Class

    ''' <summary>The tax of one tax key of an order: the positions' total (base), the rate in percent and the tax.</summary>
    Public Class SalesOrderTax
        Inherits SalesOrderItem

        Public lTaxKey As Integer
        Public cTaxRate As Decimal
        Public cTaxBase As Decimal
        Public cTaxValue As Decimal
    End Class

    ''' <summary>A sales order (tdSalesOrders) with its positions and payments.</summary>
    Public Class SalesOrder
        Inherits SalesOrderItem

        Public Positions As New SalesOrderItems(Of SalesOrderPos)
        Public Payments As New SalesOrderItems(Of SalesOrderPayment)
        ''' <summary>The order's taxes, one line per tax key of its positions (made when the order is loaded).</summary>
        Public Taxes As New SalesOrderItems(Of SalesOrderTax)

        ''' <summary>Loads the order lOrderID with positions, variant lines and payments.</summary>
        Public Function gbLoad(ByVal oClientInfo As ClientInfo, ByVal lOrderID As Integer, Optional ByVal bLock As Boolean = False) As Boolean
            Return SalesOrderTools.gbLoadOrder(oClientInfo, Me, lOrderID)
        End Function
    End Class

End Namespace
