' Builds and maintains per-user staging rows in tsTempPPSFinalStock that describe the goods
' receipts a production order produces, and turns those rows into stock movements.
' gbCreateStockInEntries clears the user's rows for an order, derives the finished and scrap
' quantities with their price and variant XML, and inserts new rows through the
' glAddNewStockInEntry overloads. Each overload fills in what is missing (warehouse, price or unit
' from product data) before handing on to the nine-argument insert. gbUpdateStockInEntry,
' gbCheckStockIn and the delete functions edit, validate and remove those rows, always keyed by
' the current user's initials plus the order ID. gbOrderChangeStock later reads the same rows,
' posts each one through glSaveMovement into a stock session and, for a sub-order, moves the
' received quantity into reservations of the parent order's position. Failures are reported
' through oErrors and signalled by False or a zero ID.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.Base
Imports dorrador.BusinessTasks.Stock.StockVariants

''' <summary>
''' Holds only Shared functions and keeps no state of its own; the shared state is in the database,
''' mostly in tsTempPPSFinalStock rows filtered by oClientProperties.sCurrentUser.
''' </summary>
Public Class PPSOrderStockFunctions

#Region " CREATE STOCK IN "

#Region " ReadOnly "

    ''' <summary>
    ''' Rebuilds the staging rows for one order: a main row for the order's product and, when a
    ''' scrap product is set, a second row for the scrap. A cQuantity of 0 means the open completed
    ''' quantity is taken from the order states. Returns False with an error added when loading,
    ''' deleting or inserting fails; a main row already inserted stays in place if the scrap insert
    ''' then fails.
    ''' </summary>
    Public Shared Function gbCreateStockInEntries(ByVal oclientInfo As ClientInfo,
                                                    ByVal lPPSOrderID As Integer,
                                                    ByVal cQuantity As Decimal) As Boolean

        Dim oPPSOrders As New PPSOrder

        Try
            ' The order is loaded together with its members and states, because every value read
            ' below comes from oMember or oStates.
            If Not oPPSOrders.bLoad(oclientInfo, lPPSOrderID, True, True) Then
                Dim sMessage As String
                sMessage = Sys.Main.Dictionary.gsTranslate(oclientInfo, "Der Information für den Zugang konnten nicht erzeugt werden (Fehler beim Laden des Auftrags).")
                oclientInfo.oErrors.bAdd(sMessage)
                Return False
            End If

            ' Existing rows of this user for the order are removed first, so repeated calls
            ' replace the entries instead of adding to them.
            If Not mbDeleteStockInEntries(oclientInfo, lPPSOrderID) Then
                Return False
            End If

            Dim lWarehouseIn As Integer = oPPSOrders.oMember.lProp("WarehouseIn")
            Dim lProductID As Integer = oPPSOrders.oMember.lProp("ProductID")
            Dim sOrderUnit As String = oPPSOrders.oMember.sProp("OrderUnit")
            Dim lVariantID As Integer = oPPSOrders.oMember.lProp("VariantID")

            Dim lScrapProductID As Integer = oPPSOrders.oMember.lProp("ScrapProductID")
            Dim lScrapVariantID As Integer = oPPSOrders.oMember.lProp("ScrapVariantID")
            Dim cScrapPercentage As Decimal = oPPSOrders.oMember.cProp("ScrapPercentage")
            Dim sScrapUnit As String = oPPSOrders.oMember.sProp("ScrapUnit")
            Dim lScrapWarehouseID As Integer = oPPSOrders.oMember.lProp("ScrapWarehouseID")

            ' Example: State3 of 120 and State5 of 20 give 100 as the quantity to book.
            If cQuantity = 0 Then
                '--> Normale Buchung der Fertigmeldung
                cQuantity = oPPSOrders.oStates.cProp("State3") - oPPSOrders.oStates.cProp("State5")
            End If

            ' Abfrage ob Ausschuss den Zugang erhöht (-1) oder reduziert (0)
            Dim lAddScrapQuantity As Integer = PPSOrderFunctions.glGetPPSProperty(oclientInfo, "AddScrapQuantity")
            ' Example with ScrapPercentage 10: under -1 an input of 110 becomes 110 / 110 * 100 =
            ' 100, and cQuantity is set to that 100 as well. Otherwise an input of 100 becomes 100
            ' * 90 / 100 = 90 while cQuantity stays 100. In both cases cQuantity is the base for
            ' the scrap quantity computed further down.
            Dim cQuantityScrap As Decimal
            If lAddScrapQuantity = -1 Then
                ' Hochrechnen des Zugangs (Zugang + prozent Ausschuss entspricht 100%)
                cQuantityScrap = cQuantity / (100 + cScrapPercentage) * 100
                cQuantity = cQuantityScrap
            Else
                ' Reduzierung des Zugangs (Zugang + prozent Ausschuss entspricht 100%)
                cQuantityScrap = cQuantity * (100 - cScrapPercentage) / 100
            End If

            Dim cNewQuantity, cNewScrapQuantity As Decimal
            ' Converts the good quantity from the order unit into the product's target unit. The
            ' result is read from cNewQuantity, which the price, the variant XML and the staging
            ' row all use.
            ProductUnits.ProductUnit.gbConvertToTargetUnit(oclientInfo, cQuantityScrap, sOrderUnit, lProductID, cNewQuantity)

            ' Preisermittlung
            Dim cCalculationPrice As Decimal = mcGetCalculationPrice(oclientInfo, oPPSOrders, cNewQuantity)

            ' Varianteninformationen
            Dim sVariantList As String
            ' gsGetVariantInfo returns an empty string when the product has no dimensions, so the
            ' row is then stored without variant XML.
            sVariantList = gsGetVariantInfo(oclientInfo, lPPSOrderID, cNewQuantity)

            ' Prüfen ob Variantenaufteilung
            Dim lNewPPSFinalStockID As Integer

            ' The nine-argument overload stores the computed calculation price and the order unit
            ' as given. A return of 0 means the insert failed and an error has already been added.
            lNewPPSFinalStockID = glAddNewStockInEntry(oclientInfo, lPPSOrderID, lProductID,
                                                        lWarehouseIn, cNewQuantity, sOrderUnit,
                                                        cCalculationPrice, lVariantID, sVariantList)

            If lNewPPSFinalStockID = 0 Then
                Return False
            End If

            ' The scrap row is only created when the order names a scrap product.
            If lScrapProductID <> 0 Then

                ' Prüfen ob Variantenaufteilung
                cNewScrapQuantity = cQuantity * cScrapPercentage / 100

                ' The scrap quantity is cQuantity times the percentage and is not converted to
                ' another unit; with cQuantity 100 and 10 percent it is 10. The variant XML here
                ' is built from the order's scrap product and scrap variant.
                sVariantList = gsGetVariantInfo(oclientInfo, lPPSOrderID, cNewScrapQuantity, True)

                ' This call matches the eight-argument overload, which looks up the price from
                ' product stock data and keeps the passed scrap warehouse. That overload passes an
                ' empty unit on to the insert, so the row receives the scrap product's base unit
                ' rather than ScrapUnit.
                lNewPPSFinalStockID = glAddNewStockInEntry(oclientInfo, lPPSOrderID, lScrapProductID,
                                                            lScrapWarehouseID, cNewScrapQuantity, sScrapUnit,
                                                            lScrapVariantID, sVariantList)

                If lNewPPSFinalStockID = 0 Then
                    Return False
                End If

            End If

            Return True

        Catch ex As Exception
            ' Any exception becomes a translated error that includes the exception text, and the
            ' function returns False.
            Dim sMessage As String = Sys.Main.Dictionary.gsTranslate(oclientInfo, "unbekannter Fehler bei dem Erzeugen der Lagerzugangsinformationen:" & ex.Message)
            oclientInfo.oErrors.bAdd(sMessage)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes one staging row of the current user for the order, selected by lTempPPSFinalStockID.
    ''' Passing 0 removes all rows of the order, because mbDeleteStockInEntries adds the ID filter
    ''' only for nonzero values.
    ''' </summary>
    Public Shared Function gbDeleteStockInEntry(ByVal oclientinfo As ClientInfo,
                                                ByVal lPPSOrderID As Integer,
                                                ByVal lTempPPSFinalStockID As Integer) As Boolean

        Try

            If Not mbDeleteStockInEntries(oclientinfo, lPPSOrderID, lTempPPSFinalStockID) Then
                Return False
            End If

            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Unerwarteter Fehler beim Löschen der Eingangsbuchung:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes all staging rows of the current user for the given order object, taking the ID from
    ''' its PPSOrderID member.
    ''' </summary>
    Public Shared Function gbDeleteStockInEntries(ByVal oclientinfo As ClientInfo,
                                                    ByVal oPPSOrder As PPSOrder) As Boolean

        Try

            If Not mbDeleteStockInEntries(oclientinfo, oPPSOrder.oMember.lProp("PPSOrderID")) Then
                Return False
            End If

            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Unerwarteter Fehler bei Bestätigen der Eingangsbuchungen:") & ex.Message)
            Return False
        End Try

    End Function


#End Region

#Region " Befree "

    ''' <summary>
    ''' Posts the current user's staging rows of an order as stock movements into the order's stock
    ''' session and, for a sub-order, passes the received main product on to the parent order's
    ''' reservations. cQuantityNew feeds the price recalculation; cQuantity is not read. Returns
    ''' False when no session exists or a step fails.
    ''' </summary>
    Friend Shared Function gbOrderChangeStock(ByVal oClientInfo As ClientInfo,
                                                ByVal oPPSOrder As PPSOrder,
                                                ByVal cQuantity As Decimal,
                                                ByVal cQuantityNew As Decimal) As Boolean

        Try
            Dim cTempPrice, cThisQuantity, cTempAssignQty, cAssignQty As Decimal
            Dim rsStock, rsReservations As Recordset
            Dim lProductID, lParentPPSOrderID, lNewReservationID, lTempPPSOrderPosID As Integer
            Dim lReservationID As Integer
            Dim lSessionID As Integer

            ' lProductID is filled with the order's PPSOrderID. It serves as the order ID for the
            ' session lookup, the row filter and the movement reference.
            lProductID = oPPSOrder.oMember.lProp("PPSOrderID")

            ' A session ID of 0 ends the call with False before any row is read.
            lSessionID = PPSOrderConfirmStockFunctions.glGetSessionID(oClientInfo, lProductID)

            If lSessionID = 0 Then
                Return False
            End If

            ' Only rows of the current user and this order are posted, which is the same key the
            ' insert and delete functions use.
            rsStock = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*",
                                                            "tsTempPPSFinalStock",
                                                            "UserInitials=" & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) &
                                                            " and PPSOrderID=" & lProductID)

            Do Until rsStock.EOF
                ' Menge prüfen
                If rsStock.Item("Quantity").cValue <> 0 Then

                    ' In journal mode (-1) the price of the main product is recalculated from the
                    ' order for cQuantityNew. Other products, and all rows outside journal mode,
                    ' use the price stored in the row.
                    If PPSOrderFunctions.glGetPPSProperty(oClientInfo, "UseJournal") = -1 And
                        rsStock.Item("ProductID").lValue = oPPSOrder.oMember.lProp("ProductID") Then
                        cTempPrice = mcGetCalculationPrice(oClientInfo, oPPSOrder, cQuantityNew)
                    Else
                        cTempPrice = rsStock.Item("Price").cValue
                    End If


                    ' glSaveMovement returns the new position ID, so 0 signals a failed save and
                    ' stops the loop. Movements already saved for earlier rows are not removed.
                    If glSaveMovement(oClientInfo, lSessionID, lProductID,
                                        rsStock.Item("ProductID").lValue, rsStock.Item("VariantInfo").sValue,
                                        rsStock.Item("WarehouseID").lValue, rsStock.Item("Quantity").cValue,
                                        rsStock.Item("Unit").sValue, cTempPrice) = 0 Then
                        Return False
                    End If

                    ' Wenn Artikel-Variantcode-Kombination identisch mit Auftrag, dann Reservierungen anpassen
                    If rsStock.Item("ProductID").lValue = oPPSOrder.oMember.lProp("ProductID") And
                        rsStock.Item("MainVariantID").lValue = oPPSOrder.oMember.lProp("VariantID") Then

                        ' Reservations are only touched for rows that carry both the order's
                        ' product and its variant. Rows with another product or variant, such as
                        ' scrap rows, only get their movement.
                        lParentPPSOrderID = oPPSOrder.oMember.lProp("ParentPPSOrderID")

                        ' Requires automatic assignment to be enabled (-1) and a parent order; an
                        ' order with ParentPPSOrderID 0 stops here.
                        If PPSOrderFunctions.glGetPPSProperty(oClientInfo, "AutoAssignmentProducts") = -1 And lParentPPSOrderID <> 0 Then

                            ' Toplevel
                            lTempPPSOrderPosID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PPSOrderPosID",
                                                                                    "tdPPSOrderPositions",
                                                                                    "PPSSubOrderID=" & oPPSOrder.oMember.lProp("PPSOrderID"))

                            ' The parent's position is the one whose PPSSubOrderID is this order.
                            ' Its reservations are found by entity code 11100 together with that
                            ' position ID.
                            rsReservations = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "ReservationPosID",
                                                                                "tdStockReservationPositions",
                                                                                "RelReferenceEntityID=11100 and RelReferenceID=" & lTempPPSOrderPosID)

                            ' cThisQuantity is the amount still to be assigned and shrinks by what
                            ' each reservation takes.
                            cThisQuantity = rsStock.Item("Quantity").cValue

                            Do Until rsReservations.EOF

                                lReservationID = rsReservations.Item("ReservationPosID").lValue
                                ' Änderung der Reservierung der oberen Auftragsposition nicht durchführen, wenn für diese Position Mengen vorhanden sind.
                                If cThisQuantity > 0 Then
                                    ' The base quantity already assigned to the reservation is
                                    ' summed before the assignment, so the change can be measured
                                    ' afterwards. A reservation without assignment rows gives 0.
                                    cTempAssignQty = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "sum(tdStockReservationAssignStocks.BaseQuantity) as Assigned ",
                                                                            "tdStockReservationPosAssignments " &
                                                                            " LEFT JOIN tdStockReservationAssignStocks on tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID",
                                                                            "ReservationPosID=" & lReservationID, Decimal.Zero)

                                    ' Assigns up to the remaining quantity to this reservation,
                                    ' from the row's warehouse, variant and variant XML.
                                    If Not Stock.StockReservation.ReservationFunctions.gbAssignReservation(oClientInfo,
                                                                                    lReservationID, rsStock.Item("WarehouseID").lValue, rsStock.Item("MainVariantID").lValue,
                                                                                    rsStock.Item("VariantInfo").sValue, cThisQuantity, False, True) Then

                                        oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beí der Zuordnung der Reservierungposition"))
                                        Return False
                                    End If

                                    cAssignQty = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "sum(tdStockReservationAssignStocks.BaseQuantity) as Assigned ",
                                                                                    "tdStockReservationPosAssignments " &
                                                                                    " LEFT JOIN tdStockReservationAssignStocks on tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID",
                                                                                    "ReservationPosID=" & lReservationID, Decimal.Zero)

                                    ' Example: 50 remaining, 10 assigned before and 40 after gives
                                    ' 50 + 10 - 40 = 20 left for the next reservation. Once
                                    ' nothing is left, the later reservations are passed over
                                    ' because the quantity is no longer positive.
                                    cThisQuantity = cThisQuantity + cTempAssignQty - cAssignQty

                                End If

                                rsReservations.MoveNext()

                            Loop

                            ' Subs und Stückliste
                            If cThisQuantity > 0 Then
                                ' Any quantity the existing reservations could not take gets a new
                                ' reservation position on the parent position. That position and
                                ' its order have to be loaded first.
                                Dim oPPSPosTop As New PPSOrderPos
                                Dim oPPSSubOrderTop As New PPSOrder
                                If Not oPPSPosTop.bLoad(oClientInfo, lTempPPSOrderPosID, True) Then
                                    oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beí dem Laden der Hauptauftragposition"))
                                    Return False
                                End If

                                If Not oPPSSubOrderTop.bLoad(oClientInfo, oPPSPosTop.oMember.lProp("PPSOrderID"), True, True) Then
                                    oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beí dem Laden des Hauptauftrages"))
                                    Return False
                                End If

                                ' glAddReservationPosition returns the new reservation ID, with 0
                                ' meaning failure. The new reservation is then assigned from the
                                ' same warehouse, variant and variant XML as the row.
                                lNewReservationID = PPSOrderPosReservationFunctions.glAddReservationPosition(oClientInfo, oPPSSubOrderTop,
                                                                                        oPPSPosTop, cThisQuantity, 0)
                                If lNewReservationID = 0 Then
                                    oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beí der Erzeugung der Reservierungposition"))
                                    Return False
                                End If

                                If Not Stock.StockReservation.ReservationFunctions.gbAssignReservation(oClientInfo,
                                                                                    lNewReservationID, rsStock.Item("WarehouseID").lValue, rsStock.Item("MainVariantID").lValue,
                                                                                    rsStock.Item("VariantInfo").sValue) Then
                                    oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beí der Zuordnung der Reservierungposition"))
                                    Return False
                                End If

                            End If
                        End If

                    End If

                End If

                ' Moves to the next staging row; the rows themselves are left in the table here.
                rsStock.MoveNext()
            Loop

            ' An exception lands in the empty Catch, so the function then ends with the Boolean
            ' default False and no error message is added.
            Return True

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Creates one stock session position as an incoming movement for the order and saves it
    ''' directly in normal process mode. The order ID goes into ReferenceInfo with entity name
    ''' PPSOrders, and both dates use the current time. Returns the new PosID, or 0 when the save
    ''' fails.
    ''' </summary>
    Public Shared Function glSaveMovement(ByVal oclientinfo As ClientInfo,
                                            ByVal lStockSessionID As Integer,
                                            ByVal lPPSOrderID As Integer,
                                            ByVal lProductID As Integer,
                                            ByVal sVariantInfo As String,
                                            ByVal lWarehouseID As Integer,
                                            ByVal cQuantity As Decimal,
                                            ByVal sUnit As String,
                                            ByVal cPrice As Decimal) As Integer

        Dim oOPos As Stock.StockMain.StockSessionPos
        Dim lNewPPSPosID As Integer

        oOPos = New Stock.StockMain.StockSessionPos

        oOPos.oProperties.Prop("SessionID") = lStockSessionID
        oOPos.oProperties.Prop("DivisionNr") = oclientinfo.oClientProperties.lDivisionNr
        oOPos.oProperties.Prop("ProductID") = lProductID
        oOPos.oProperties.Prop("TargetWarehouseID") = lWarehouseID
        oOPos.oProperties.Prop("Quantity") = cQuantity
        oOPos.oProperties.Prop("Unit") = sUnit
        ' The movement type for additions comes from the PPS settings through
        ' glGetStockMovementTypeAdd.
        oOPos.oProperties.Prop("MovementType") = PPSOrderFunctions.glGetStockMovementTypeAdd(oclientinfo)
        oOPos.oProperties.Prop("EditDate") = Date.Now
        oOPos.oProperties.Prop("MovementDate") = Date.Now
        oOPos.oProperties.Prop("ReferenceInfo") = lPPSOrderID
        oOPos.oProperties.Prop("ReferenceEntity") = "PPSOrders"
        oOPos.oProperties.Prop("Price") = cPrice
        oOPos.oProperties.Prop("PosState") = 0

        ' The variant XML from the staging row is carried into ProductInfo.
        oOPos.oProperties.Prop("ProductInfo") = sVariantInfo

        If Not oOPos.bSavePositionDirect(oclientinfo, lStockSessionID, Stock.StockMovement.PublicEnums.wfEnumStockProcessModes.wfProcessModeNormal) Then
            Return 0
        End If

        ' PosID is read back from the properties after the save.
        lNewPPSPosID = oOPos.oProperties.lProp("PosID")

        Return lNewPPSPosID

    End Function

#End Region

#End Region

#Region " Add / Update "

    ''' <summary>
    ''' Hinzufügen einer Variante zu einer Artikelposition (Produktionsauftragsposition)
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="lPPSOrderID"></param>
    ''' <param name="lProductID"></param>
    ''' <param name="sVariantInfo"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Die Funktion kann dann gerufen werden, wenn in der Druckfunktion nur eine Mengenangabe für den Produktionsfortschritt angegeben ist.
    ''' Es gibt keine Variantenzuordnung und darf auch nicht vorhanden sein.
    ''' </remarks>
    Public Shared Function glAddNewStockInEntry(ByVal oClientInfo As ClientInfo,
                                                ByVal lPPSOrderID As Integer,
                                                ByVal lProductID As Integer,
                                                ByVal sVariantInfo As String) As Integer

        ' Overload for a product given only with variant XML. The warehouse comes from the
        ' product's ManufacturingWarehouseIn, and the quantity and main variant come from the XML.
        ' The eight-argument overload then supplies the price and unit.
        Dim lWarehouseID, lPriceCriteria As Integer
        Dim sPriceField As String = ""
        Dim cQuantity As Decimal
        Dim lVariantID, lDivDependency As Integer
        Dim oXmlDoc As XmlDocument
        Dim oXmlNode As XmlNode
        Dim sFilter As String
        Dim rs As Recordset
        Dim sUnit As String = ""

        oXmlDoc = New XmlDocument()

        ' Division dependency and base unit come from the product. A missing product leaves the
        ' dependency at 0, so stock data of division 0 is read.
        rs = DataMethods.grsGetDBRecordset(oClientInfo, "DivisionDependency,BaseUnit", "tdProducts", "ProductID=" & lProductID)

        If Not rs.EOF Then
            lDivDependency = rs.Item("DivisionDependency").lValue
            sUnit = rs.Item("BaseUnit").sValue
        End If

        sFilter = "ProductID=" & lProductID
        ' Only -1 restricts the stock data to the current division; any other value reads the row
        ' with DivisionNr 0.
        If lDivDependency = -1 Then
            sFilter &= " and DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr
        Else
            sFilter &= " and DivisionNr=0"
        End If


        lPriceCriteria = PPSOrderFunctions.glGetPPSProperty(oClientInfo, "GetStockInTypeAdd")


        ' GetStockInTypeAdd chooses the price column: 0 ValuationPrice, 1 MeanPurchasePrice, 2
        ' AverageStockPrice, 3 LastPurchasePrice, 4 AveragePurchasePrice, 5 CalcPurchasePrice, 6
        ' LastManufacturingPrice, 7 AverageManufacturingPrice, 8 CalcPurchasePrice2.
        Select Case lPriceCriteria

            Case 0 : sPriceField = "ValuationPrice"

            Case 2 : sPriceField = "AverageStockPrice"

            Case 3 : sPriceField = "LastPurchasePrice"

            Case 4 : sPriceField = "AveragePurchasePrice"

            Case 1 : sPriceField = "MeanPurchasePrice"

            Case 5 : sPriceField = "CalcPurchasePrice"

            Case 8 : sPriceField = "CalcPurchasePrice2"

            Case 6 : sPriceField = "LastManufacturingPrice"

            Case 7 : sPriceField = "AverageManufacturingPrice"

        End Select

        ' Lager aus Artikelstöttdaten entnehmen
        rs = DataMethods.grsGetDBRecordset(oClientInfo, "ManufacturingWarehouseIn," & sPriceField & " as Price",
                                    "tdProductStockInfo", sFilter)
        ' Only the warehouse is used here; the price read alongside it is looked up again by the
        ' next overload. Without a stock-data row the warehouse stays 0.
        If Not rs.EOF Then
            lWarehouseID = rs.Item("ManufacturingWarehouseIn").lValue
        End If

        If sVariantInfo <> "" Then
            Try
                ' Parse and lookup errors are swallowed. Values set before the failing step are
                ' kept, and the others stay at 0 or at the passed XML.
                oXmlDoc.loadXML(sVariantInfo)

                ' When a Configs element exists, only that element is kept as the stored variant
                ' XML. Without one, the full passed XML is stored and quantity and variant stay 0.
                oXmlNode = oXmlDoc.selectSingleNode("//*/Configs")

                If Not oXmlNode Is Nothing Then

                    sVariantInfo = oXmlNode.xml

                    ' XPath paths starting with // search from the document root, so the first
                    ' QuantitySelected and MainVariantID anywhere in the document are taken. A
                    ' missing element throws into the empty Catch.
                    cQuantity = Sys.Tools.DataTypeFunctions.gcCCur(oXmlNode.selectSingleNode("//*/QuantitySelected").text)
                    lVariantID = Sys.Tools.DataTypeFunctions.glCInt(oXmlNode.selectSingleNode("//*/MainVariantID").text)

                End If
            Catch ex As Exception
                ' nix
            End Try
        End If

        ' The empty unit lets the following overloads fill in the product's base unit.
        Return glAddNewStockInEntry(oClientInfo, lPPSOrderID, lProductID, lWarehouseID, cQuantity, "", lVariantID, sVariantInfo)

    End Function

    ''' <summary>
    ''' Hinzufügen einer Variante zu einer Artikelposition (Produktionsauftragsposition)
    ''' </summary>
    ''' <param name="oClientInfo"></param>
    ''' <param name="lPPSOrderID"></param>
    ''' <param name="lProductID"></param>
    ''' <param name="lWarehouseID"></param>
    ''' <param name="cQuantity"></param>
    ''' <param name="sUnit"></param>
    ''' <param name="lMainVariantID"></param>
    ''' <param name="sVariantInfo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function glAddNewStockInEntry(ByVal oClientInfo As ClientInfo,
                                            ByVal lPPSOrderID As Integer,
                                            ByVal lProductID As Integer,
                                            ByVal lWarehouseID As Integer,
                                            ByVal cQuantity As Decimal,
                                            ByVal sUnit As String,
                                            ByVal lMainVariantID As Integer,
                                            ByVal sVariantInfo As String) As Integer


        ' Overload that takes its price from product stock data using GetStockInTypeAdd, with the
        ' same column mapping and division rule as the overload above. It passes the given
        ' warehouse, quantity, variant and XML on to the insert. The unit argument does not reach
        ' the insert: an empty unit is passed on, so the stored unit is the product's base unit.
        Dim lPriceCriteria As Integer
        Dim sPriceField As String = ""
        Dim cPrice As Decimal
        Dim lDivDependency As Integer
        Dim sFilter As String
        Dim rs As Recordset
        Dim lUseVariantValuation As Integer

        lPriceCriteria = PPSOrderFunctions.glGetPPSProperty(oClientInfo, "GetStockInTypeAdd")
        lUseVariantValuation = PPSOrderFunctions.glGetPPSProperty(oClientInfo, "UseVariantValuationAdd")

        rs = DataMethods.grsGetDBRecordset(oClientInfo, "DivisionDependency,BaseUnit", "tdProducts", "ProductID=" & lProductID)

        If Not rs.EOF Then
            lDivDependency = rs.Item("DivisionDependency").lValue
            sUnit = rs.Item("BaseUnit").sValue
        End If

        sFilter = "ProductID=" & lProductID
        If lDivDependency = -1 Then
            sFilter &= " and DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr
        Else
            sFilter &= " and DivisionNr=0"
        End If

        ' The column mapping matches the four-argument overload. The stock-data row is selected by
        ' product and division only, without a variant condition.
        Select Case lPriceCriteria

            Case 0 : sPriceField = "ValuationPrice"

            Case 2 : sPriceField = "AverageStockPrice"

            Case 3 : sPriceField = "LastPurchasePrice"

            Case 4 : sPriceField = "AveragePurchasePrice"

            Case 1 : sPriceField = "MeanPurchasePrice"

            Case 5 : sPriceField = "CalcPurchasePrice"

            Case 8 : sPriceField = "CalcPurchasePrice2"

            Case 6 : sPriceField = "LastManufacturingPrice"

            Case 7 : sPriceField = "AverageManufacturingPrice"

        End Select

        ' Lager aus Artikelstöttdaten entnehmen
        rs = DataMethods.grsGetDBRecordset(oClientInfo, "ManufacturingWarehouseIn," & sPriceField & " as Price",
                                    "tdProductStockInfo", sFilter)

        ' Without a stock-data row the price stays 0.
        If Not rs.EOF Then
            cPrice = rs.Item("Price").cValue
        End If

        Return glAddNewStockInEntry(oClientInfo, lPPSOrderID, lProductID, lWarehouseID, cQuantity, "",
                                    cPrice, lMainVariantID, sVariantInfo)

    End Function

    ''' <summary>
    ''' Performs the actual insert of one staging row for the current user and returns its new
    ''' TempPPSFinalStockID, or 0 with an error added. An order ID or product ID of 0 is rejected
    ''' before anything is written.
    ''' </summary>
    Public Shared Function glAddNewStockInEntry(ByVal oClientInfo As ClientInfo,
                                            ByVal lPPSOrderID As Integer,
                                            ByVal lProductID As Integer,
                                            ByVal lWarehouseID As Integer,
                                            ByVal cQuantity As Decimal,
                                            ByVal sUnit As String,
                                            ByVal cPrice As Decimal,
                                            ByVal lMainVariantID As Integer,
                                            ByVal sVariantInfo As String) As Integer

        Dim lTempPPSFinalStockID As Integer
        Dim sSQL As String

        Try
            If lPPSOrderID = 0 Then
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Artikelposition wurde kein Produktionsauftrag übergeben."))
                Return 0
            End If

            If lProductID = 0 Then
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Artikelposition wurde kein Artikel übergeben."))
                Return 0
            End If

            ' An empty unit falls back to the product's base unit.
            If sUnit = "" Then
                sUnit = DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" & lProductID)
            End If

            ' The ID comes from the record ID counter for tsTempPPSFinalStock; rows are addressed
            ' by user initials plus this ID.
            lTempPPSFinalStockID = RecordID.glGetNextRecordID(oClientInfo, "tsTempPPSFinalStock")

            ' Placeholders $1$ to $9$ are replaced one by one. Strings go through gsStr2Sql and
            ' decimals through DataTypeFunctions.Str, while integers are inserted as they are.
            sSQL = "INSERT tsTempPPSFinalStock(UserInitials,TempPPSFinalStockID,PPSOrderID,ProductID,WarehouseID,Quantity,Unit,Price,MainVariantID) " &
                    "VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$)"

            sSQL = StringFunctions.Replace(sSQL, "$1$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), True)
            sSQL = StringFunctions.Replace(sSQL, "$2$", lTempPPSFinalStockID, True)
            sSQL = StringFunctions.Replace(sSQL, "$3$", lPPSOrderID, True)
            sSQL = StringFunctions.Replace(sSQL, "$4$", lProductID, True)
            sSQL = StringFunctions.Replace(sSQL, "$5$", lWarehouseID, True)
            sSQL = StringFunctions.Replace(sSQL, "$6$", DataTypeFunctions.Str(cQuantity), True)
            sSQL = StringFunctions.Replace(sSQL, "$7$", DataTools.gsStr2Sql(sUnit), True)
            sSQL = StringFunctions.Replace(sSQL, "$8$", DataTypeFunctions.Str(cPrice), True)
            sSQL = StringFunctions.Replace(sSQL, "$9$", lMainVariantID, True)

            DataMethods2.glDBExecute(oClientInfo, sSQL)

            ' VariantInfo is written by a separate memo update after the insert, keyed by the user
            ' and the new ID, so the row already exists when the memo is stored.
            DataMethods2.gbUpdateMemo(oClientInfo, "tsTempPPSFinalStock", "VariantInfo", sVariantInfo,
                                      "UserInitials=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) &
                                      " and TempPPSFinalStockID=" & lTempPPSFinalStockID)

            Return lTempPPSFinalStockID

        Catch ex As Exception
            oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Artikelposition ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Changes one field of a staging row of the current user. sFieldName picks the column and
    ''' sFieldValue is converted to that column's type. Returns True only when the update changed at
    ''' least one row.
    ''' </summary>
    Public Shared Function gbUpdateStockInEntry(ByVal oClientInfo As ClientInfo,
                                                ByVal lPPSOrderID As Integer,
                                                ByVal lTempPPSFinalStockID As Integer,
                                                ByVal sFieldName As String,
                                                ByVal sFieldValue As String) As Boolean

        Dim sSQL As String
        Dim sUpdate As String = ""
        Dim oXmlDoc As XmlDocument
        Dim oXmlNode As XmlNode
        Dim sVariantInfo As String = ""
        Dim cQuantity As Decimal

        oXmlDoc = New XmlDocument()


        Try
            ' With ID 0 the row is looked up by user and order instead; when several rows match,
            ' the one glGetDBValue returns is used, and finding no row is an error.
            If lTempPPSFinalStockID = 0 Then
                sSQL = "UserInitials=" & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) &
                            " and PPSOrderID=" & lPPSOrderID
                lTempPPSFinalStockID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "TempPPSFinalStockID", "tsTempPPSFinalStock", sSQL)
                If lTempPPSFinalStockID = 0 Then
                    oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Es wurde keine Position für die Variantenaufteilung gefunden."))
                    Return False
                End If
            End If

            sSQL = "UserInitials=" & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) &
                        " and TempPPSFinalStockID=" & lTempPPSFinalStockID

            ' Field names are matched exactly. Any other name leaves sUpdate empty and is reported
            ' as an error below.
            Select Case sFieldName
                Case "Quantity"
                    sUpdate = "Quantity=" & DataTypeFunctions.Str(DataTypeFunctions.gcCCur(sFieldValue))
                Case "WarehouseID"
                    sUpdate = "WarehouseID=" & DataTypeFunctions.glCInt(sFieldValue)
                Case "Price"
                    sUpdate = "Price=" & DataTypeFunctions.Str(DataTypeFunctions.gcCCur(sFieldValue))
                Case "Unit"
                    sUpdate = "Unit=" & DataTools.gsStr2Sql(sFieldValue)
                Case "VariantInfo"

                    ' For VariantInfo, the Configs element is stored and Quantity is set from its
                    ' QuantitySelected, so the variant XML and the quantity change together. An
                    ' empty value, unparsable XML or a missing Configs element stores an empty
                    ' VariantInfo and sets Quantity to 0.
                    If sFieldValue <> "" Then
                        Try
                            oXmlDoc.loadXML(sFieldValue)

                            oXmlNode = oXmlDoc.selectSingleNode("//*/Configs")

                            If Not oXmlNode Is Nothing Then

                                sVariantInfo = oXmlNode.xml

                                cQuantity = Sys.Tools.DataTypeFunctions.gcCCur(oXmlNode.selectSingleNode("//*/QuantitySelected").text)

                            End If
                        Catch ex As Exception
                            ' nix
                        End Try
                    End If

                    ' Speichern aller VariantInfos
                    If Not DataMethods2.gbUpdateMemo(oClientInfo, "tsTempPPSFinalStock", "VariantInfo", sVariantInfo, sSQL) Then
                        Return False
                    End If

                    sUpdate = "Quantity=" & DataTypeFunctions.Str(cQuantity)

            End Select

            If sUpdate = "" Then
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Es wurde kein gültiges Feld für die Änderung der Artikelposition angegeben."))
                Return False
            End If

            ' glDBUpdate returns the number of affected rows; 0 means no row matched the user and
            ' ID.
            If DataMethods2.glDBUpdate(oClientInfo, "tsTempPPSFinalStock", sUpdate, sSQL) > 0 Then
                Return True
            Else
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Es wurde keine Artikelposition geändert"))
                Return False
            End If

        Catch ex As Exception
            oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "unbekannter Fehler beim Ändern einer Artikelposition:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' wird vor dem Stornieren des Auftrages nur als Hilfskriterium zum Prüfen, ob Lagerzugänge vorhanden sind.
    ''' hier wird nur das vorhandensein des Lagercodes geprüft.
    ''' </summary>
    ''' <param name="oclientinfo"></param>
    ''' <param name="lPPSOrderID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function gbCheckStockIn(ByVal oclientinfo As ClientInfo,
                                            ByVal lPPSOrderID As Integer) As Boolean

        ' Checks that each staging row of the current user for the order has a warehouse. The
        ' first row with WarehouseID 0 gives False with an error, and an order with no rows gives
        ' True.
        Dim rs As Recordset
        Dim sSQL As String
        Try
            sSQL = "UserInitials=" & DataTools.gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser) &
                                " and PPSOrderID=" & lPPSOrderID

            rs = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tsTempPPSFinalStock", sSQL)

            Do Until rs.EOF
                If rs.Item("WarehouseID").lValue = 0 Then
                    oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Es wurde nicht bei allen Artikeln ein Zugangslager hinterlegt."))
                    Return False
                End If
                rs.MoveNext()
            Loop

            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "unbekannter Fehler beim Prüfen der Lagerbuchungen:") & ex.Message)
            Return False
        End Try


    End Function

#End Region

#Region " getter "

#Region " Lager "

    ''' <summary>
    ''' Returns the receipt warehouse for a product from its stock data: ManufacturingWarehouseIn,
    ''' or MainWarehouse when that is 0. Returns 0 when the product or its stock-data row is
    ''' missing.
    ''' </summary>
    Public Shared Function glGetWarehouseIn(ByVal oClientInfo As ClientInfo,
                                            ByVal lProductID As Integer) As Integer

        Dim rs As Recordset
        Dim lDivisionDependency, lMainWarehouseIn As Integer
        Dim sFilter As String
        Dim rs1 As Recordset

        rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "DivisionDependency", "tdProducts",
                                                    "ProductID=" & lProductID)
        If rs.EOF Then
            Return 0
        Else
            lDivisionDependency = rs.Item("DivisionDependency").lValue

            sFilter = "ProductID=" & lProductID
            ' Here only 0 means division-independent; any other value, including -1, reads the row
            ' of the current division.
            If lDivisionDependency = 0 Then
                sFilter &= " and DivisionNr=0"
            Else
                sFilter &= " and DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr
            End If

            rs1 = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "ManufacturingWarehouseIn,MainWarehouse", "tdProductStockInfo",
                                                        sFilter)

            If rs1.EOF Then
                Return 0
            Else
                ' lMainWarehouseIn starts at 0, so the manufacturing warehouse is read first and
                ' MainWarehouse only fills in for a 0.
                If lMainWarehouseIn = 0 Then
                    lMainWarehouseIn = rs1.Item("ManufacturingWarehouseIn").lValue
                End If

                If lMainWarehouseIn = 0 Then
                    lMainWarehouseIn = rs1.Item("MainWarehouse").lValue
                End If

                Return lMainWarehouseIn
            End If

        End If

    End Function

#End Region

#Region " Variante "

    ''' <summary>
    ''' Prüfen ob Variantencode für Artikel vorhanden sind. 
    ''' Wenn bOnlyOptional == true - werden nur Optionale Varianten berücksichtigt
    ''' </summary>
    ''' <param name="oclientinfo"></param>
    ''' <param name="lProductID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function glProductDimensions(ByVal oclientinfo As ClientInfo,
                                                ByVal lProductID As Integer,
                                                ByVal bOnlyOptional As Boolean) As Integer

        ' Counts the product's dimension rows joined to tdDimensions; with bOnlyOptional, only
        ' rows with Mandetory=0 are counted. gsGetVariantInfo uses both counts to choose the shape
        ' of its XML.
        If bOnlyOptional Then
            Return Sys.Data.DataMethods.glGetDBCount(oclientinfo, "tdProductDimensions " &
                                                        " inner join tdDimensions on tdProductDimensions.DimensionID = tdDimensions.DimensionID",
                                                        "Mandetory=0 " &
                                                        " and Productid=" & lProductID)
        Else
            Return Sys.Data.DataMethods.glGetDBCount(oclientinfo, "tdProductDimensions " &
                                                        " inner join tdDimensions on tdProductDimensions.DimensionID = tdDimensions.DimensionID",
                                                        "Productid=" & lProductID)

        End If

    End Function

    ''' <summary>
    ''' Erzeugen einer VariantInfo (oder übergabe in übergeber XML
    ''' </summary>
    ''' <param name="oclientinfo"></param>
    ''' <param name="lPPSOrderID"></param>
    ''' <returns>
    ''' XML der Varianteninformationen
    ''' </returns>
    ''' <remarks>
    ''' Die VariantInfo wird anhand des Auftrages und der zugehörigen Bestellposition erzeugt.
    ''' </remarks>
    Public Shared Function gsGetVariantInfo(ByVal oclientinfo As ClientInfo,
                                            ByVal lPPSOrderID As Integer,
                                            ByVal cSetQuantity As Decimal) As String

        ' Shortcut for the order's main product, without scrap.
        Return gsGetVariantInfo(oclientinfo, lPPSOrderID, cSetQuantity, False)

    End Function

    ''' <summary>
    ''' Erzeugen einer VariantInfo (oder übergabe in übergeber XML
    ''' </summary>
    ''' <param name="oclientinfo"></param>
    ''' <param name="lPPSOrderID"></param>
    ''' <returns>
    ''' XML der Varianteninformationen
    ''' </returns>
    ''' <remarks>
    ''' Die VariantInfo wird anhand des Auftrages und der zugehörigen Bestellposition erzeugt.
    ''' </remarks>
    Public Shared Function gsGetVariantInfo(ByVal oclientinfo As ClientInfo,
                                            ByVal lPPSOrderID As Integer,
                                            ByVal cSetQuantity As Decimal,
                                            ByVal bScrap As Boolean) As String

        ' Builds variant XML for the order's main product, or for its scrap product when bScrap is
        ' set, carrying the given quantity. Returns an empty string when the product has no
        ' dimensions, when the order is missing (with an error added) or on an exception.
        Dim oLSquantity As Decimal
        Dim oPPSData As Recordset
        Dim oTempEdit As Recordset
        Dim sVariantInfo As String = ""
        Dim lProductID, lVariantID As Integer
        Dim oVariantInfo As VariantInfo
        Dim oVariantinfoPos As VariantInfoPos

        Try
            If Not bScrap Then

                ' In every branch the quantity taken equals cSetQuantity, because OpenState5 is
                ' only used when it is equal to it.
                oTempEdit = DataMethods.grsGetDBRecordset(oclientinfo, "OpenState5", "tsTempPPSOrderEdit",
                                            "UserInitials=" & DataTools.gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser) &
                                            " and PPSOrderID=" & lPPSOrderID)

                If Not oTempEdit.EOF Then
                    If oTempEdit.Item("OpenState5").cValue = cSetQuantity Then
                        oLSquantity = oTempEdit.Item("OpenState5").cValue
                    Else
                        oLSquantity = cSetQuantity
                    End If
                Else
                    oLSquantity = cSetQuantity

                End If

            Else
                oLSquantity = cSetQuantity
            End If

            ' sVariantInfo is still empty at this point, so the order row is always read.
            If sVariantInfo = "" Then

                oPPSData = DataMethods.grsGetDBRecordset(oclientinfo, "ProductID,VariantID,ScrapProductID,ScrapVariantID", "tdPPSOrders",
                                        "PPSOrderID=" & lPPSOrderID)

                If oPPSData.EOF Then
                    oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Fehler bei dem Ermitteln der Variantendefinition: Auftrag ist nicht vorhanden"))
                    Return ""
                End If

                If Not bScrap Then

                    lProductID = oPPSData.Item("ProductID").lValue
                    lVariantID = oPPSData.Item("VariantID").lValue

                Else

                    lProductID = oPPSData.Item("ScrapProductID").lValue
                    lVariantID = oPPSData.Item("ScrapVariantID").lValue

                End If

                ' Example: a product with 2 dimensions that are both mandatory has 0 optional ones
                ' and gets one position holding the full quantity for the order's variant. With
                ' any optional dimension, only the main variant is set and no position is added.
                If glProductDimensions(oclientinfo, lProductID, False) > 0 Then

                    If glProductDimensions(oclientinfo, lProductID, True) = 0 Then

                        oVariantInfo = New VariantInfo
                        oVariantInfo.oMember.Prop("MainVariantID") = lVariantID
                        oVariantinfoPos = New VariantInfoPos
                        oVariantinfoPos.cQuantity = oLSquantity
                        oVariantinfoPos.lVariantID = lVariantID
                        oVariantInfo.VariantPositions.Add(oVariantinfoPos)

                        Return oVariantInfo.sXML(True)
                    Else
                        oVariantInfo = New VariantInfo
                        oVariantInfo.oMember.Prop("MainVariantID") = lVariantID
                        Return oVariantInfo.sXML(True)

                    End If

                Else
                    sVariantInfo = ""
                End If

            End If

            Return sVariantInfo

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "unbekannter Fehler bei dem Ermitteln der Variantendefinition:") & ex.Message)
            Return ""
        End Try


    End Function

    Public Shared Function gsGetVariantInfoDialog(ByVal oclientinfo As ClientInfo,
                                    ByVal sXML As String,
                                    ByVal lProductID As Integer,
                                    ByVal lVariantID As Integer,
                                    ByVal sUnit As String,
                                    ByVal lWarehouseID As Integer,
                                    ByVal cQuantity As Decimal,
                                    ByVal bAddQuntity As Boolean) As String

        ' Collects product number, matchcode, unit, decimals and unit description for a product
        ' and hands them to msGetVariantXML to build the variant dialog parameters. Returns an
        ' empty string when the product is missing, or when it has neither variants nor serial
        ' numbers.
        Dim lUnitDecimals As Integer
        Dim rs As Recordset
        Dim sProductNumber, sMatchCode As String
        Dim lVariantPrices As Integer
        Dim sUnitDesc As String


        rs = DataMethods.grsGetDBRecordset(oclientinfo, "ProductNumber,Matchcode,BaseUnit,BaseDecimals,VariantPrices", "tdProducts", "ProductID=" & lProductID)

        If Not rs.EOF Then
            sProductNumber = rs.Item("ProductNumber").sValue
            sMatchCode = rs.Item("Matchcode").sValue

            ' An empty unit means the base unit. Decimals come from BaseDecimals only when the
            ' unit is the base unit; otherwise they stay 0.
            If sUnit = "" Then
                sUnit = rs.Item("BaseUnit").sValue
                lUnitDecimals = rs.Item("BaseDecimals").lValue
            Else
                If sUnit = rs.Item("BaseUnit").sValue Then
                    lUnitDecimals = rs.Item("BaseDecimals").lValue
                End If
            End If

            lVariantPrices = rs.Item("VariantPrices").lValue

        Else
            Return ""
        End If

        ' A decimals value of -1 is replaced by the unit-specific decimals in tdProductUnits,
        ' which default to 0.
        If lUnitDecimals = -1 Then
            lUnitDecimals = DataMethods.glGetDBValue(oclientinfo, "UnitDecimals", "tdProductUnits",
                                    "ProductID=" & lProductID & " AND Unit=" & DataTools.gsStr2Sql(sUnit), 0)
        End If

        ' The unit description is read from tdUnits by unit name.
        sUnitDesc = DataMethods.gsGetDBValue(oclientinfo, "UnitDesc", "tdUnits", " UnitName=" & DataTools.gsStr2Sql(sUnit))

        Return msGetVariantXML(oclientinfo, lProductID, sProductNumber, sMatchCode, sUnit, lUnitDecimals,
                                sUnitDesc, lWarehouseID, lVariantID, lVariantPrices, cQuantity, bAddQuntity, sXML)

    End Function


    ''' <summary>
    ''' Erzeugen der VariantDefinition
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>wenn kein Variantencode vorhanden - leere Zeichenkette sonst XML</remarks>
    Private Shared Function msGetVariantXML(ByVal oClientInfo As ClientInfo,
                                            ByVal lProductID As Integer,
                                            ByVal sProductNumber As String,
                                            ByVal sMatchcode As String,
                                            ByVal sUnit As String,
                                            ByVal lUnitDecimals As Integer,
                                            ByVal sUnitDesc As String,
                                            ByVal lWarehouseId As Integer,
                                            ByVal lFixVariantID As Integer,
                                            ByVal lVariantPrices As Integer,
                                            ByVal cQuantity As Decimal,
                                            ByVal bAddQuantity As Boolean,
                                            ByVal sConfig As String) As String

        ' Assembles the Params XML by string concatenation. The Booleans AddQuantity, HasVariants
        ' and HasSerialNumbers are written through glCInt.
        Dim sXml As String
        Dim bHasVariants, bHasSerials As Boolean

        ' gbGetVariantInfo reports through its arguments whether the product has variants or
        ' serial numbers; with neither, no XML is produced.
        Stock.StockMain.StockProductInfo.gbGetVariantInfo(oClientInfo, lProductID, bHasVariants, bHasSerials)

        If Not bHasVariants And Not bHasSerials Then
            Return ""
        End If

        sXml = "<Params>"
        sXml &= "<AddQuantity>" & DataTypeFunctions.glCInt(bAddQuantity) & "</AddQuantity>"
        sXml &= "<ShowUnUsed>-1</ShowUnUsed>"
        sXml &= "<PosID>0</PosID>"
        sXml &= "<ProductID>" & lProductID & "</ProductID>"
        sXml &= "<ProductNumber>" & sProductNumber & "</ProductNumber>"
        sXml &= "<Matchcode>" & sMatchcode & "</Matchcode>"
        sXml &= "<Quantity>" & cQuantity & "</Quantity>"
        sXml &= "<DisableSerialNumbers>0</DisableSerialNumbers>"

        sXml &= "<Unit>" & sUnit & "</Unit>"
        sXml &= "<UnitDecimals>" & lUnitDecimals & "</UnitDecimals>"
        sXml &= "<UnitDesc>" & sUnitDesc & "</UnitDesc>"

        sXml &= "<HasVariants>" & DataTypeFunctions.glCInt(bHasVariants) & "</HasVariants>"
        sXml &= "<HasSerialNumbers>" & DataTypeFunctions.glCInt(bHasSerials) & "</HasSerialNumbers>"

        ' entweder Variantwerte vorhanden oder Artikel mit Variantcode --> keine Preise --> Seriennumenrobjekte:

        sXml &= "<WarehouseID>" & lWarehouseId & "</WarehouseID>"
        sXml &= "<ShowSingle>" & "0" & "</ShowSingle>"

        ' A passed configuration is appended as it is. Otherwise a VariantInfo carrying only the
        ' fixed main variant is appended.
        If sConfig <> "" Then
            sXml &= sConfig
        Else

            Dim oVariantInfo As VariantInfo
            oVariantInfo = New VariantInfo()
            oVariantInfo.oMember.Prop("MainVariantID") = lFixVariantID

            sXml &= oVariantInfo.sXML(True)
        End If

        sXml &= "</Params>"

        Return sXml

    End Function


#End Region

#Region " Preis "

    ''' <summary>
    ''' Liefert den Preis für diesen Auftrag
    ''' </summary>
    ''' <param name="oclientinfo"></param>
    ''' <param name="oPPSOrder"></param>
    ''' <param name="cQuantity"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function mcGetCalculationPrice(ByVal oclientinfo As ClientInfo,
                                                    ByVal oPPSOrder As PPSOrder,
                                                    ByVal cQuantity As Decimal) As Decimal

        ' Determines the receipt price from GetStockInType, which is a different setting from
        ' GetStockInTypeAdd. Values 0 and 1 read a stored price, 2 runs a calculation scheme for
        ' the order, and any other value returns 0.
        Dim lPriceCriteria As Integer
        Dim cCalculationPrice As Decimal
        Dim lDescCalcSchemeID, lDescVersionID, lUseJournal As Integer
        Dim cCompleteStockCount As Decimal
        Dim lPPSOrderID, lProductID, lVariantID As Integer
        Dim bDivDep As Boolean
        Dim oCalc As New dorrador.BusinessTasks.Calculation.Calculation.CalculationDefinition
        Dim oCalcPos As BusinessTasks.Calculation.Calculation.CalculationPos
        Dim sPriceName As String

        lPriceCriteria = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "GetStockInType")

        Select Case lPriceCriteria

            Case 0, 1 ' letzte und mittlerer Einkaufspreis
                lProductID = oPPSOrder.oMember.lProp("ProductID")

                ' The variant narrows the lookup only when UseVariantValuation is -1; otherwise
                ' VariantID 0 is queried.
                If PPSOrderFunctions.glGetPPSProperty(oclientinfo, "UseVariantValuation") = -1 Then
                    lVariantID = oPPSOrder.oMember.lProp("VariantID")
                Else
                    lVariantID = 0
                End If

                ' 0 reads CalcPurchasePrice and 1 reads CalcPurchasePrice2. The row is taken from
                ' the current division for division-dependent products, otherwise from division 0,
                ' and a missing row gives 0.
                If lPriceCriteria = 0 Then
                    sPriceName = "CalcPurchasePrice"
                Else
                    sPriceName = "CalcPurchasePrice2"
                End If

                bDivDep = DataMethods.gbGetDBValue(oclientinfo, "DivisionDependency", "tdProducts",
                                                    "ProductID=" & lProductID)
                cCalculationPrice = DataMethods.gcGetDBValue(oclientinfo, sPriceName, "tdProductStockInfo",
                                                            "ProductID=" & lProductID &
                                                            " AND VariantID=" & lVariantID &
                                                            " AND DivisionNr=" & IIf(bDivDep, oclientinfo.oClientProperties.lDivisionNr, 0), Decimal.Zero)

            Case 2 ' Fertigungspreis
                ' nur Rechenweg und variante, alles weitere durch Formel
                lDescCalcSchemeID = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "CalculationSchemeID")
                lDescVersionID = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "VersionID")
                lUseJournal = PPSOrderFunctions.glGetPPSProperty(oclientinfo, "UseJournal")

                If lUseJournal = -1 Then
                    ' Es gibt nur eine Kalkulationsvariante, die wird anteilig von Fertigstellt (PPSOrderPos.State3)/
                    ' gelieferte fertig (PPSOrderPos.State5) berechnet. Gibt es keinen Lagerzugang, dann
                    ' wird die Materialkalkulation zum Durchnittspreis (PPSOrderPos.State5 = 0) auf bestellte(PPSOrderPos.State1)
                    ' Menge Berechnet.
                    cCompleteStockCount = oPPSOrder.oStates.cProp("State5")
                    ' Example: State5 of 0 gives a divisor of 1, so the calculated amount is used
                    ' undivided.
                    If cCompleteStockCount = 0 Then
                        cCompleteStockCount = 1
                    End If
                Else
                    ' Without the journal, the divisor is the order's State1 quantity.
                    cCompleteStockCount = oPPSOrder.oStates.cProp("State1")

                End If

                lPPSOrderID = oPPSOrder.oMember.lProp("PPSOrderID")

                ' The scheme is loaded, filled with this order's data and then calculated for
                ' cQuantity with the journal flag.
                oCalc.gbLoad(oclientinfo, lDescCalcSchemeID, lDescVersionID)
                dorrador.BusinessTasks.Calculation.Calculation.CalculationMethods.gbInitPPSOrder(oclientinfo, oCalc, lPPSOrderID)
                oCalc.gbCalculate(oclientinfo, cQuantity, lUseJournal)

                For Each oCalcPos In oCalc.oPositions

                    ' Example: for cQuantity 100 the member read is Quantity100, and a value of
                    ' 500 with a divisor of 50 gives a price of 10. When several positions carry
                    ' PPSStockIn -1, the last one wins.
                    If oCalcPos.oMembers.sProp("PPSStockIn", "") = "-1" Then
                        cCalculationPrice = oCalcPos.oMembers.cProp("Quantity" & cQuantity) / cCompleteStockCount
                    End If

                Next

        End Select

        Return cCalculationPrice


    End Function

#End Region

#End Region

    ''' <summary>
    ''' Deletes the current user's staging rows for an order, narrowed to one row when
    ''' lTempPPSFinalStockID is nonzero. The number of deleted rows is not checked, so deleting
    ''' nothing still returns True.
    ''' </summary>
    Private Shared Function mbDeleteStockInEntries(ByVal oclientinfo As ClientInfo,
                                                    ByVal lPPSOrderID As Integer,
                                                    Optional ByVal lTempPPSFinalStockID As Integer = 0) As Boolean

        Dim sSQL As String

        Try

            sSQL = "UserInitials=" & DataTools.gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser) & " and PPSOrderID=" & lPPSOrderID
            If lTempPPSFinalStockID <> 0 Then
                sSQL = sSQL & " and TempPPSFinalStockID=" & lTempPPSFinalStockID
            End If

            Call DataMethods2.glDBDelete(oclientinfo, "tsTempPPSFinalStock", sSQL)

            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "Bei dem Löschen der alten Lagerbuchungseinträge ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

End Class
