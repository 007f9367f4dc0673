' Turns a PPS order position into a one-line purchase order for external production. It passes
' through only work-process and component positions and returns True without action for any other
' kind. It takes the supplier and product from the position, then builds the order in a fixed
' order: order type, supplier, product position, quantity, back-links. It then saves the whole
' order. Each failed step returns False, and the validation and save failures add a translated
' message to oErrors first.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataMethods3
Imports dorrador.Sys.Main.Structures
Imports ValueTypeProperties = System.Collections.Specialized.ValueTypeProperties
Imports vbm = dorrador.Sys.Data.DataMethods
Imports vbm2 = dorrador.Sys.Data.DataMethods2
Imports vbm3 = dorrador.Sys.Data.DataMethods3
Imports bt = dorrador.BusinessTasks.Base
Imports dorrador.BusinessTasks.Base.ProductVariants
Imports dorrador.BusinessTasks.Base.ProductUnits
Imports dorrador.BusinessTasks.Base.ProductUnits.ProductUnit
Imports dorrador.BusinessTasks.Base.ProductDimensions
Imports dorrador.BusinessTasks.Base.ProductIdentCodes
Imports dorrador.fxCloneMethods

Public Class PPSOrderExternalProductionFunctions

    Public Shared Function gbCreateExternalOrder(ByVal oclientInfo As ClientInfo, ByVal oPPSOrder As PPSOrder, ByVal oPPSOrderPos As PPSOrderPos, ByVal cQuantity As Decimal, ByVal cCurrentQuantity As Decimal) As Boolean
        Try
            ' Any other position type counts as success, so callers looping over all positions are
            ' not stopped by it.
            If oPPSOrderPos.lComponentPosTypeID <> PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess And oPPSOrderPos.lComponentPosTypeID <> PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent Then
                Return True
            End If
            ' Processing continues only when lIsExternalNoInfoPos returns -1; any other value
            ' leaves the position alone and reports success.
            If oPPSOrderPos.lIsExternalNoInfoPos(oclientInfo) <> -1 Then
                Return True
            End If
            ' A zero supplier or product ID is treated as "not set" and stops creation before any
            ' purchase objects are built.
            Dim lSupplierID As Int32 = oPPSOrderPos.oMember.lProp("ExternalSupplierID")
            Dim lProductID As Int32 = oPPSOrderPos.oMember.lProp("ExternalProductID")
            If lSupplierID = 0 Then
                oclientInfo.oErrors.bAdd(gsTranslate(oclientInfo, "Der Fremdferigungsauftrag konnte nicht angelegt werden, da kein Lieferant hinterlegt ist."))
                Return False
            End If
            If lProductID = 0 Then
                oclientInfo.oErrors.bAdd(gsTranslate(oclientInfo, "Der Fremdferigungsauftrag konnte nicht angelegt werden, da kein Artikel hinterlegt ist."))
                Return False
            End If

            Dim oPurchaseOrder As New BusinessTasks.Purchase.Orders.PurchaseOrder
            oPurchaseOrder.gbNew(oclientInfo)
            ' The order type must be set up before gbSetSupplier, and the supplier must be set
            ' before the product position is filled through gbSetProduct, which takes the order as
            ' context.
            If oPurchaseOrder.gbInitOrderType(oclientInfo, Purchase.Orders.PurchaseOrder.PurchaseOrderTypeConstants.wfPurchaseOrder) = False Then
                Return False
            End If

            If BusinessTasks.Purchase.Orders.PurchaseOrderMethods.gbSetSupplier(oclientInfo, oPurchaseOrder, lSupplierID) = False Then
                Return False
            End If

            Dim oPurchasPos As New Purchase.Orders.PurchaseOrderPos
            If oPurchasPos.gbNew(oclientInfo, Purchase.Orders.PublicEnums.wfEnumPurchasePosTypes.wfPurchasePosTypeProduct) = False Then
                Return False
            End If

            If Purchase.Orders.PurchaseOrderPosMethods.gbSetProduct(oclientInfo, oPurchaseOrder, oPurchasPos, lProductID, True) = False Then
                Return False
            End If

            ' Only the outstanding amount is ordered. For example, cQuantity 10 and
            ' cCurrentQuantity 4 give 6, which is converted into the purchase position's Unit for
            ' lProductID, with BaseUnit passed alongside.
            Dim cFinalQuantity As Decimal
            gbConvertToTargetUnit(oclientInfo, cQuantity - cCurrentQuantity, oPurchasPos.oMember.sProp("Unit"), lProductID, cFinalQuantity, oPurchasPos.oMember.sProp("BaseUnit"))
            oPurchasPos.oMember.Prop("Quantity") = cFinalQuantity
            oPurchasPos.oMember.Prop("PPSOrderPosID") = oPPSOrderPos.oMember.lProp("PPSOrderPosID")
            ' For a component whose position belongs to another PPS order than oPPSOrder, the
            ' purchase position also records oPPSOrder's ID, so it points at the order being
            ' processed.
            If oPPSOrderPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent And oPPSOrder.oMember.lProp("PPSOrderID") <> oPPSOrderPos.oMember.lProp("PPSOrderID") Then
                oPurchasPos.oMember.Prop("PPSOrderID") = oPPSOrder.oMember.lProp("PPSOrderID")
            End If
            ' -1 marks the position as external production.
            oPurchasPos.oMember.Prop("ExternalProduction") = -1
            oPurchasPos.oMember.Prop("PosText") = oPPSOrderPos.oMember.sProp("DescriptionText")
            ' The order carries exactly this one position, so it is numbered 1.
            oPurchasPos.oMember.Prop("PosNumber") = 1
            oPurchaseOrder.Positions.bAdd(oPurchasPos)

            ' The save returns the new order's ID. Zero signals failure, and the reason is read
            ' from the order's Message property.
            Dim lID As Int32 = Purchase.Orders.PurchaseOrderMethodsT.glSavePurchaseOrder(oclientInfo, oPurchaseOrder, True)
            If lID = 0 Then
                oclientInfo.oErrors.bAdd(gsTranslate(oclientInfo, "Fehler bei der Speicherung des Fremdferigungsauftrags:") & oPurchaseOrder.oMember.sProp("Message"))
                Return False
            End If

            Return True
        Catch oEX As Exception
            oclientInfo.oErrors.bAdd(gsTranslate(oclientInfo, "Unbekannter Fehler bei der Erstellung des Fremdferigungsauftrags:") & oEX.Message)
            Return False
        End Try
    End Function
End Class
