Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Namespace Global.dorrador.BusinessTasks.Purchase.Orders

    Public Module PublicEnums

        ''' <summary>
        ''' Position types of a purchase order (tdPurchaseOrderPos.PosType).
        ''' </summary>
        Public Enum wfEnumPurchasePosTypes
            wfPurchasePosTypeProduct = 1
            wfPurchasePosProduct = 1
            wfPurchasePosTypeText = 2
        End Enum

    End Module

    ''' <summary>
    ''' A purchase order in memory: head (oMember, tdPurchaseOrders) and positions. It is written
    ''' by PurchaseOrderMethodsT.glSavePurchaseOrder.
    ''' </summary>
    Public Class PurchaseOrder

        ''' <summary>
        ''' Purchase order types (tdPurchaseOrders.OrderType).
        ''' </summary>
        Public Enum PurchaseOrderTypeConstants
            wfPurchaseRequest = 1
            wfPurchaseOrder = 2
        End Enum

        Public oMember As New DynamicObject
        Public Positions As New PurchaseOrderPositions
        ''' <summary>The order's taxes, one line per tax key of its positions (made when the order is loaded).</summary>
        Public Taxes As New PurchaseOrderTaxes

        ''' <summary>Loads the order lOrderID with positions and variant lines (see PurchaseOrderTools.gbLoadOrder).</summary>
        Public Function gbLoad(ByVal oClientInfo As ClientInfo, ByVal lOrderID As Integer, Optional ByVal bLock As Boolean = False) As Boolean
            Return PurchaseOrderTools.gbLoadOrder(oClientInfo, Me, lOrderID)
        End Function

        ''' <summary>
        ''' Starts a new, empty order of the current user and division dated today.
        ''' </summary>
        Public Function gbNew(ByVal oClientInfo As ClientInfo) As Boolean
            oMember = New DynamicObject
            Positions = New PurchaseOrderPositions
            oMember.set_Prop("OrderID", 0)
            oMember.set_Prop("OrderDate", Date.Today)
            oMember.set_Prop("BookingDate", Date.Today)
            oMember.set_Prop("DivisionNr", oClientInfo.oClientProperties.lDivisionNr)
            oMember.set_Prop("OrderState", 0)
            oMember.set_Prop("Message", "")
            Return True
        End Function

        ''' <summary>
        ''' Sets the order type; False for a type that does not exist in tdPurchaseOrderTypes.
        ''' </summary>
        Public Function gbInitOrderType(ByVal oClientInfo As ClientInfo, ByVal eOrderType As PurchaseOrderTypeConstants) As Boolean
            If BTDataAccess.glScalarInt(oClientInfo, "SELECT COUNT(*) FROM tdPurchaseOrderTypes WHERE OrderType=@p0", CInt(eOrderType)) = 0 Then
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Bestellart ist nicht vorhanden:") & CInt(eOrderType))
                Return False
            End If
            oMember.set_Prop("OrderType", CInt(eOrderType))
            Return True
        End Function

    End Class

    ''' <summary>
    ''' The positions of a purchase order.
    ''' </summary>
    Public Class PurchaseOrderPositions
        Implements IEnumerable

        Private mcolItems As New List(Of PurchaseOrderPos)

        ''' <summary>
        ''' Adds a position; lBefore is the 1-based place to insert at, -1 appends.
        ''' </summary>
        Public Function bAdd(ByVal oPos As PurchaseOrderPos, Optional ByVal lBefore As Integer = -1) As Boolean
            If lBefore < 1 Or lBefore > mcolItems.Count Then
                mcolItems.Add(oPos)
            Else
                mcolItems.Insert(lBefore - 1, oPos)
            End If
            Return True
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return mcolItems.Count
            End Get
        End Property

        ''' <summary>The position at the 0-based lIndex.</summary>
        Default Public ReadOnly Property Item(ByVal lIndex As Integer) As PurchaseOrderPos
            Get
                Return mcolItems(lIndex)
            End Get
        End Property

        Public Function oItem(ByVal lIndex As Integer) As PurchaseOrderPos
            Return mcolItems(lIndex)
        End Function

        Public ReadOnly Property lCount As Integer
            Get
                Return mcolItems.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mcolItems.GetEnumerator()
        End Function

    End Class

    ''' <summary>
    ''' A purchase order position (tdPurchaseOrderPos) with its variant quantities.
    ''' </summary>
    Public Class PurchaseOrderPos

        Public oMember As New DynamicObject
        Public Variants As New PurchaseOrderPosVars

        Public Function gbNew(ByVal oClientInfo As ClientInfo, ByVal ePosType As wfEnumPurchasePosTypes) As Boolean
            oMember = New DynamicObject
            Variants = New PurchaseOrderPosVars
            oMember.set_Prop("OrderPosID", 0)
            oMember.set_Prop("PosType", CInt(ePosType))
            oMember.set_Prop("Quantity", 0D)
            oMember.set_Prop("BaseQuantity", 0D)
            oMember.set_Prop("UnitConversion", 1D)
            Return True
        End Function

    End Class

    ''' <summary>
    ''' The variant quantities of a purchase order position.
    ''' </summary>
    Public Class PurchaseOrderPosVars
        Implements IEnumerable

        Private mcolItems As New List(Of PurchaseOrderPosVar)

        ''' <summary>
        ''' Adds a variant line. The key is not used; lBefore/lAfter -1 append.
        ''' </summary>
        Public Sub Add(ByVal oVar As PurchaseOrderPosVar, Optional ByVal sKey As String = "", Optional ByVal lBefore As Integer = -1, Optional ByVal lAfter As Integer = -1)
            mcolItems.Add(oVar)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mcolItems.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mcolItems.GetEnumerator()
        End Function

    End Class

    ''' <summary>
    ''' A variant quantity of a purchase order position (tdPurchaseOrderPosVar).
    ''' </summary>
    Public Class PurchaseOrderPosVar
        Public oMember As New DynamicObject
    End Class

End Namespace
