' Manages production planning proposals in tdPPSProposals. It creates them from a product with
' defaults taken from tdProducts, links planning rows to them, changes their quantity or project,
' turns their open quantity into a purchase order, closes them and deletes them. Every method is
' Shared, works through a loaded PPSProposal plus direct SQL helpers, and reports problems through
' oClientInfo.oErrors. A proposal tracks Quantity against QuantityPPSOrder and
' QuantityPurchaseOrder: glCreatePurchaseOrder raises QuantityPurchaseOrder, records a
' PPSProposalOrder link and may close the proposal through gbSetClosed, while
' gbChangePPSProposalQuantity refuses quantities below what is already processed. Of these
' methods, only gbDeletePPSProposal opens a transaction.
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.BusinessTasks.PPS.PPSOrders.PPSOrderFunctions
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.BusinessTasks.Purchase.Orders.PurchaseOrderTools
Imports dorrador.BusinessTasks.Purchase.Orders.PurchaseOrderMethods2
Imports dorrador.BusinessTasks.Purchase.Orders.PurchaseOrderMethodsT
Imports dorrador.BusinessTasks.Purchase.Orders.PurchaseOrderPosMethods
Imports dorrador.BusinessTasks.PPS.PPSOrders.PPSProposalEditFunctions
Imports dorrador.BusinessTasks.Base.ProductUnits

Public Class PPSProposalFunctions

    ''' <summary>
    ''' Ermittelt alle nicht umgewandelten Mengen des angegebenen Produktes
    ''' </summary>
    ''' <returns>cQuantity</returns>
    Public Shared Function gcGetOpenPPSProposalQuantity(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer) As Decimal

        Dim cOpenQuantity As Decimal

        ' Sums Quantity over every tdPPSProposals row for this product and variant, with no filter
        ' on IsClosed or on the processed quantities; 0 is passed as the fallback value.
        cOpenQuantity = gcGetDBValue(oClientInfo, "sum(Quantity)", "tdPPSProposals", "ProductID=" & lProductID & " and variantid=" & lVariantID, 0, wfEnumDataSources.wfDataSourceClient)
        Return cOpenQuantity

    End Function

    Public Shared Function glCreatePPSProposal(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer, ByVal cBaseQuantity As Decimal) As Integer
        ' Passes no unit, so Unit stays the product's BaseUnit from tdProducts and BaseQuantity
        ' equals Quantity.
        Return glCreatePPSProposal(oClientInfo, lProductID, lVariantID, cBaseQuantity, "", Nothing)
    End Function

    ''' <summary>
    ''' Returns the new PPSProposalID, or 0 when the insert fails or anything throws; an exception
    ''' is swallowed without adding an entry to oErrors.
    ''' </summary>
    Public Shared Function glCreatePPSProposal(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer, ByVal cQuantity As Decimal, ByVal sUnit As String, ByVal oAddParams As Sys.Tools.DynamicObject) As Integer
        Dim cBaseQuantity As Decimal
        Try

            Dim oProposal As New PPSProposal

            ' A missing oAddParams becomes an empty object, so the override loop below runs
            ' unchanged.
            If oAddParams Is Nothing Then oAddParams = New dorrador.Sys.Tools.DynamicObject

            With oProposal
                .oMember.Prop("ProductID") = lProductID
                .oMember.Prop("VariantID") = lVariantID
                Dim rs As Sys.Data.Recordset
                rs = grsGetDBRecordset(oClientInfo, "BaseUnit,MainSupplier", "tdProducts", "ProductID=" & lProductID, "", "", wfEnumDataSources.wfDataSourceClient)
                ' Unit and SupplierID default to the product's BaseUnit and MainSupplier; an
                ' unknown product leaves them unset.
                If Not rs.EOF Then
                    .oMember.Prop("Unit") = rs("BaseUnit").sValue
                    .oMember.Prop("SupplierID") = rs("MainSupplier").lValue
                End If

                .oMember.Prop("BaseQuantity") = cQuantity
                .oMember.Prop("Quantity") = cQuantity
                ' With sUnit given, Quantity stays in that unit and BaseQuantity is replaced by
                ' cBaseQuantity, which is only assigned through the gbConvertToBaseUnit call; with
                ' no unit, both hold cQuantity.
                If sUnit <> "" Then
                    .oMember.Prop("Unit") = sUnit
                    ProductUnit.gbConvertToBaseUnit(oClientInfo, cQuantity, sUnit, lProductID, cBaseQuantity)
                    .oMember.Prop("BaseQuantity") = cBaseQuantity
                End If

                ' Extra properties are copied last, so they overwrite any value set above,
                ' including ProductID, Unit, SupplierID or the quantities.
                For Each oProperty As dorrador.Sys.Tools.DynamicObjectProperty In oAddParams
                    .oMember.Prop(oProperty.sName) = oProperty.vntValue
                Next

                If .bInsert(oClientInfo) = False Then Return 0


                Dim lProposalID As Integer
                ' The new ID is read back from oMember after bInsert, with 0 if the property is
                ' absent.
                lProposalID = .oMember.lProp("PPSProposalID", 0)
                Return lProposalID

            End With

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Creates one PPSProposalReference for each tdProductPlanning row found, copying PlanningType
    ''' and OrderPosID and pointing it at lProposalID. An empty list returns True at once. The first
    ''' failed insert returns False and leaves earlier references in place. An exception is logged
    ''' and the function ends with the default False.
    ''' </summary>
    Public Shared Function gbInsertReferences(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProposalID As Integer, ByVal sPlanningIDs As String) As Boolean
        Try
            If sPlanningIDs = "" Then Return True
            Dim rs As dorrador.Sys.Data.Recordset

            Dim sIDs As String = ""
            ' Semicolons are treated as commas, blanks are dropped and each ID goes through CLng,
            ' so "3; 5,,7" becomes "3,5,7"; a non-numeric entry throws and is reported by the
            ' Catch.
            For Each sID As String In Split(Sys.Tools.StringFunctions.Replace(sPlanningIDs, ";", ",", True), ",")
                If Trim(sID) <> "" Then sIDs &= If(sIDs = "", "", ",") & CLng(Trim(sID)).ToString
            Next

            rs = grsGetDBRecordset(oClientInfo, "PlanningType,OrderPosID", "tdProductPlanning", "PlanningID IN (" & sIDs & ")", "", "", wfEnumDataSources.wfDataSourceClient)

            While rs.EOF = False
                Dim oPPSRef As PPSProposalReference
                oPPSRef = New PPSProposalReference
                oPPSRef.oMember.Prop("PlanningType") = rs("PlanningType").sValue
                oPPSRef.oMember.Prop("OrderPosID") = rs("OrderPosID").sValue
                oPPSRef.oMember.Prop("PPSProposalID") = lProposalID
                If Not oPPSRef.bInsert(oClientInfo) Then Return False
                rs.MoveNext()

            End While

            Return True

        Catch ex As Exception
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Unerwarteter Fehler beim Setzten der Referenzen für die Fertigungsdispo:") & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Sets Quantity and BaseQuantity to the same cNewQuantity with no unit conversion, then saves
    ''' the proposal.
    ''' </summary>
    Public Shared Function gbChangePPSProposalQuantity(ByVal oClientinfo As Sys.Data.ClientInfo, ByVal lPPSProposalID As Integer, ByVal cNewQuantity As Decimal) As Boolean
        Dim oPPSProposal As New PPSProposal
        Try

            If Not oPPSProposal.bLoad(oClientinfo, lPPSProposalID) Then Return False

            ' Example: with QuantityPPSOrder 4 and QuantityPurchaseOrder 3, a new quantity of 6 is
            ' rejected, while 7 or more is accepted.
            If cNewQuantity < oPPSProposal.oMember.cProp("QuantityPPSOrder", 0) + oPPSProposal.oMember.cProp("QuantityPurchaseOrder", 0) Then
                oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Die Menge des Fertigungsdispoeintrages kann nicht geändert werden, da die weiterverarbeitete Menge größer als die neue Menge ist."))
                Return False
            End If

            oPPSProposal.oMember.Prop("BaseQuantity") = cNewQuantity
            oPPSProposal.oMember.Prop("Quantity") = cNewQuantity

            If Not oPPSProposal.bSave(oClientinfo) Then Return False

            Return True

        Catch ex As Exception
            oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Unerwarteter Fehler beim Ändern der Menge des Fertigungsdispoeintrages:") & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Pushes the new project onto each PPS order linked to the proposal. Links whose PPSOrderID is
    ''' 0, such as the purchase order links written by glCreatePurchaseOrder, are skipped.
    ''' </summary>
    Public Shared Function gbChangePPSProposalProjectID(ByVal oClientinfo As Sys.Data.ClientInfo, ByVal lPPSProposalID As Integer, ByVal lNewProjectID As Integer) As Boolean
        Dim oproposal As New PPSProposal
        Try
            ' A project of 0 is treated as nothing to change and returns True without loading the
            ' proposal.
            If lNewProjectID = 0 Then Return True

            If Not oproposal.bLoad(oClientinfo, lPPSProposalID) Then Return False

            For Each oProposalorder As PPSProposalOrder In oproposal.oOrders
                If oProposalorder.oMember.lProp("PPSOrderID", 0) <> 0 Then

                    Dim oppsOrder As New PPSOrder
                    oppsOrder.bLoad(oClientinfo, oProposalorder.oMember.lProp("PPSOrderID", 0), True, False)

                    ' Orders already on the project are not saved again. No transaction is opened
                    ' here, so orders saved before a failing save keep the new project.
                    If oppsOrder.oMember.lProp("ProjectID", 0) <> lNewProjectID Then
                        oppsOrder.oMember.Prop("ProjectID") = lNewProjectID
                        If Not oppsOrder.bSave(oClientinfo) Then Return False
                    End If
                End If

            Next

            Return True

        Catch ex As Exception
            oClientinfo.oErrors.bAdd(gsTranslate(oClientinfo, "Unerwarteter Fehler beim Ändern des Projektes des Fertigungsdispoeintrages:") & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Erzeugt entsprechende Einkaufsbestellung aus dem Fertigungsdispo Eintrag
    ''' </summary>
    Public Shared Function glCreatePurchaseOrder(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lPPSProposalID As Integer) As Integer
        ' Passing 0 as cSubQuantity orders the whole open quantity of the proposal.
        Return glCreatePurchaseOrder(oClientInfo, lPPSProposalID, 0)
    End Function

    ''' <summary>
    ''' Creates a purchase order with a single product position for the proposal's supplier, records
    ''' the link in tdPPSProposalOrders, raises the proposal's QuantityPurchaseOrder and may close
    ''' the proposal. Returns the new order ID, or 0 on a checked failure; an exception is logged
    ''' and the default 0 is returned.
    ''' </summary>
    Public Shared Function glCreatePurchaseOrder(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lPPSProposalID As Integer, ByVal cSubQuantity As Decimal) As Integer
        Try

            Dim oPPSProposal As New PPSProposal
            Dim oPPSProposalOrder As New PPSProposalOrder
            ' Lade Fertigungsdispo
            If Not oPPSProposal.bLoad(oClientInfo, lPPSProposalID) Then Return 0

            ' setze benötigte Daten
            Dim lProductID As Integer = oPPSProposal.oMember.lProp("ProductID", 0)
            Dim lVariantID As Integer = oPPSProposal.oMember.lProp("VariantID", 0)

            Dim cNewQuantity As Decimal

            ' The open quantity is Quantity less what already went to purchase and PPS orders: 10
            ' - 3 - 2 orders 5. A negative result is rejected here, and exactly 0 is rejected by
            ' the check below.
            If cSubQuantity = 0 Then
                ' ermittle offene Menge
                cNewQuantity = oPPSProposal.oMember.cProp("Quantity", 0) - oPPSProposal.oMember.cProp("QuantityPurchaseOrder", 0) - oPPSProposal.oMember.cProp("QuantityPPSOrder", 0)
                If cNewQuantity < 0 Then
                    oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Es konnte keine offene Menge ermittelt werden."))
                    Return 0
                End If
            Else
                cNewQuantity = cSubQuantity
            End If

            ' This check also rejects a negative cSubQuantity passed in by the caller.
            If cNewQuantity <= 0 Then
                oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Geben Sie eine Bestellmenge an."))
                Return 0
            End If

            Dim sUnit As String = oPPSProposal.oMember.sProp("Unit", "")
            Dim lSupplierID As Integer = oPPSProposal.oMember.lProp("SupplierID", 0)

            ' The supplier comes from the proposal, which glCreatePPSProposal fills from the
            ' product's MainSupplier unless oAddParams overrides it.
            If lSupplierID = 0 Then
                oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Es wurde kein Lieferant für die anlage der Bestellung hinterlegt"))
                Return 0
            End If

            ' Erzeuge Einkaufsbestellung
            Dim oPurchaseOrder As dorrador.BusinessTasks.Purchase.Orders.PurchaseOrder = goCreatePurchaseOrder(oClientInfo, 2, "", lSupplierID, False)

            ' Erzeuge Position
            Dim oOrderPos As New dorrador.BusinessTasks.Purchase.Orders.PurchaseOrderPos
            ' The position is created as a product position before its product and unit are set;
            ' Quantity and BaseQuantity then both receive cNewQuantity, in the proposal's unit.
            oOrderPos.gbNew(oClientInfo, dorrador.BusinessTasks.Purchase.Orders.PublicEnums.wfEnumPurchasePosTypes.wfPurchasePosProduct)
            gbSetProduct(oClientInfo, oPurchaseOrder, oOrderPos, lProductID, True)
            gbSetProductUnit(oClientInfo, oPurchaseOrder, oOrderPos, sUnit)

            oOrderPos.oMember.Prop("BaseQuantity") = cNewQuantity
            oOrderPos.oMember.Prop("Quantity") = cNewQuantity

            ' A proposal with a variant also gets a variant line carrying the same quantities.
            If lVariantID <> 0 Then
                Dim oInvVar As New dorrador.BusinessTasks.Purchase.Orders.PurchaseOrderPosVar
                oInvVar.oMember.Prop("VariantID") = lVariantID
                oInvVar.oMember.Prop("BaseQuantity") = cNewQuantity
                oInvVar.oMember.Prop("Quantity") = cNewQuantity
                oOrderPos.Variants.Add(oInvVar, "", -1, -1)
            End If

            Dim sPosNumber As String = ""
            ' The position number is derived from an empty starting value, since this order holds
            ' no other position.
            sPosNumber = gsGetNextPositionNumber(sPosNumber)
            oOrderPos.oMember.Prop("PosNumber") = sPosNumber


            ' Einfügen und Füllen in Collection
            oPurchaseOrder.Positions.bAdd(oOrderPos, 1)

            ' Speichern
            Dim lOrderID As Integer
            lOrderID = glSavePurchaseOrder(oClientInfo, oPurchaseOrder, True)

            ' The link is filled after the save so that OrderID can hold the new order's ID;
            ' PPSOrderID 0 marks it as a purchase link.
            oPPSProposalOrder.oMember.Prop("QuantityPurchaseOrder") = oPPSProposalOrder.oMember.cProp("QuantityPurchaseOrder", 0) + cNewQuantity
            oPPSProposalOrder.oMember.Prop("PPSProposalID") = oPPSProposal.oMember.lProp("PPSProposalID", 0)
            oPPSProposalOrder.oMember.Prop("PPSOrderID") = 0
            oPPSProposalOrder.oMember.Prop("OrderID") = lOrderID
            oPPSProposalOrder.oMember.Prop("BaseQuantity") = cNewQuantity

            ' The link is inserted before the proposal is saved, and nothing here runs in a
            ' transaction, so a failed save still leaves the link in place.
            If Not oPPSProposalOrder.bInsert(oClientInfo) Then Return 0

            oPPSProposal.oMember.Prop("QuantityPurchaseOrder") = oPPSProposal.oMember.cProp("QuantityPurchaseOrder", 0) + cNewQuantity

            If Not oPPSProposal.bSave(oClientInfo) Then Return 0


            gbClearEntries(oClientInfo, lPPSProposalID)

            ' Closes automatically only when the processed quantities reach Quantity and
            ' PPSProposalAutoClose is -1, the Visual Basic value for True. Example: Quantity 10,
            ' purchase 8 after this order and PPS 2 give 10, so the proposal closes.
            If oPPSProposal.oMember.cProp("QuantityPurchaseOrder", 0) + oPPSProposal.oMember.cProp("QuantityPPSOrder", 0) >= oPPSProposal.oMember.cProp("Quantity", 0) Then
                If glGetPPSProperty(oClientInfo, "PPSProposalAutoClose", 0) = -1 Then
                    oPPSProposal.oMember.Prop("IsClosed") = -1
                    ' gbSetClosed reloads the proposal and updates it by ID, so the in-memory
                    ' IsClosed only supplies the -1 argument.
                    If Not gbSetClosed(oClientInfo, lPPSProposalID, oPPSProposal.oMember.lProp("IsClosed", 0)) Then Return 0
                End If
            End If


            Return lOrderID

        Catch ex As Exception
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Unerwarteter Fehler beim Erzeugen des Einkaufsbeleges:") & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Writes IsClosed straight to tdPPSProposals by SQL once the proposal has loaded; a failed
    ''' load returns False. A glDBUpdate result of 0 is reported as failure, and an exception is
    ''' logged before the default False is returned.
    ''' </summary>
    Public Shared Function gbSetClosed(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lPPSProposalID As Integer, ByVal lIsClosed As Integer) As Boolean
        Try
            Dim oPPSProposal As New PPSProposal
            If Not oPPSProposal.bLoad(oClientInfo, lPPSProposalID) Then Return False
            If glDBUpdate(oClientInfo, "tdPPSProposals", "IsClosed=" & lIsClosed, "PPSProposalID=" & lPPSProposalID) = 0 Then

                ' ERROR
                oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Der Fertigungsdispositionseintrag konnte nicht abgeschlossen werden."))
                Return False
            End If

            Return True

        Catch ex As Exception
            oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Der Fertigungsdispositionseintrag konnte nicht abgeschlossen werden: unbekannter Fehler:") & ex.Message)

        End Try

    End Function

    Public Shared Function gbDeletePPSProposal(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal lPPSProposalID As Integer) As Boolean
        ' Deletes without checking whether the proposal has linked orders.
        Return gbDeletePPSProposal(oclientinfo, lPPSProposalID, False)
    End Function

    Public Shared Function gbDeletePPSProposal(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal lPPSProposalID As Integer, ByVal bCheckUsage As Boolean) As Boolean
        Try
            Dim ooPPSProposal As New PPSProposal

            ' Every exit after this point either rolls back or commits the transaction opened
            ' here.
            oclientinfo.oDataConn.gbBeginTrans(oclientinfo)
            If Not ooPPSProposal.bLoad(oclientinfo, lPPSProposalID) Then
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return False
            End If

            If bCheckUsage Then

                ' Any link that names a PPS order or a purchase order blocks the deletion.
                For Each oPPSProposal As PPSProposalOrder In ooPPSProposal.oOrders
                    If oPPSProposal.oMember.lProp("PPSOrderID", 0) <> 0 Or oPPSProposal.oMember.lProp("OrderID", 0) <> 0 Then

                        oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der PPS Dispoeintrag konnte nicht gelöscht werden, da dieser schon verwendet wird."))
                        oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                        Return False

                    End If

                Next

            End If

            If Not ooPPSProposal.bDelete(oclientinfo) Then
                oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                Return False

            End If

            oclientinfo.oDataConn.gbCommitTrans(oclientinfo)
            Return True

        Catch ex As Exception
            oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Der PPS Dispoeintrag konnte nicht gelöscht werden: unbekannter Fehler:") & ex.Message)
        End Try

    End Function

End Class
