Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.Stock.StockMovement.PublicEnums

Namespace Global.dorrador.BusinessTasks.Stock.StockMain

    ''' <summary>
    ''' One stock movement of a session (tdStockSessionPos). Saving it "direct" books it at once:
    ''' the stock of the warehouse (tdStockMain / tdStockWarehouses) changes and the journal
    ''' (tdStockJournalMain / tdStockJournalWarehouse) records the change. A position with a
    ''' source warehouse removes stock, one with a target warehouse adds stock.
    ''' </summary>
    Public Class StockSessionPos

        ''' <summary>
        ''' Holds the position's values: bSavePositionDirect and mbBook read them,
        ''' bSavePositionDirect writes PosID, SessionID, Price and PosState back, and bLoad replaces
        ''' the whole object with a stored row. Because bRemovePositionDirect reads PosID from here,
        ''' the same object can cancel a position right after saving it.
        ''' </summary>
        Public oProperties As New DynamicObject

        ''' <summary>
        ''' Loads the position named by oProperties("PosID").
        ''' </summary>
        Public Function bLoad(ByVal oClientInfo As ClientInfo) As Boolean
            Dim rs As Recordset
            ' PosID is taken from the current object before the load replaces it; without one, 0
            ' is looked up.
            Dim lPosID As Integer = oProperties.lProp("PosID", 0)

            rs = BTDataAccess.grsQuery(oClientInfo, "SELECT * FROM tdStockSessionPos WHERE PosID=@p0", lPosID)
            If rs.EOF Then
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Lagerposition wurde nicht gefunden."))
                Return False
            End If
            ' The row is copied into a new object, so properties set before the load are dropped.
            ' When the row is missing, the old object stays as it was.
            oProperties = New DynamicObject
            DynamicObjectTools.gbInit(oProperties, rs)
            Return True
        End Function

        ''' <summary>
        ''' Writes the position into session lSessionID and books it. The price, when none is
        ''' given, is the valuation price of the product. PosID and Price are set afterwards.
        ''' </summary>
        Public Function bSavePositionDirect(ByVal oClientInfo As ClientInfo, ByVal lSessionID As Integer, ByVal eProcessMode As wfEnumStockProcessModes) As Boolean
            Dim lPosID As Integer
            Dim lProductID As Integer
            Dim cPrice As Decimal
            Dim cBaseQuantity As Decimal
            Dim sBaseUnit As String = ""

            Try
                ' Both checks run before an ID is drawn or a row is written, so an invalid
                ' position leaves the database unchanged.
                lProductID = oProperties.lProp("ProductID", 0)
                If lProductID = 0 Then
                    oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Lagerposition hat keinen Artikel."))
                    Return False
                End If
                ' A position may name both warehouses; mbBook then removes the stock from the
                ' source and adds it to the target, which makes a transfer.
                If oProperties.lProp("SourceWarehouseID", 0) = 0 And oProperties.lProp("TargetWarehouseID", 0) = 0 Then
                    oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Lagerposition hat kein Lager."))
                    Return False
                End If

                cPrice = oProperties.cProp("Price", 0)
                ' A price of 0 counts as no price, even when 0 was set on purpose.
                ' gcGetValuationPrice sorts DivisionNr descending, so the division's own row is
                ' used before the one for division 0. When neither row exists, the price stays 0.
                If cPrice = 0 Then cPrice = StockProductInfo.gcGetValuationPrice(oClientInfo, lProductID, oProperties.lProp("DivisionNr", oClientInfo.oClientProperties.lDivisionNr))

                ' The stock and the journal are kept only in the base quantity and base unit found
                ' here. The entered Quantity and Unit are stored beside them just for reference.
                Base.ProductUnits.ProductUnit.gbConvertToBaseUnit(oClientInfo, oProperties.cProp("Quantity", 0), oProperties.sProp("Unit", ""), lProductID, cBaseQuantity, sBaseUnit)

                ' PosState is written as the literal 1 and is mirrored into oProperties after
                ' booking. Processmode is stored as the enum's number: 0 for normal, 1 for
                ' dependent.
                lPosID = RecordID.glGetNextRecordID(oClientInfo, "tdStockSessionPos")
                BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdStockSessionPos (PosID, SessionID, DivisionNr, ProductID, SourceWarehouseID, TargetWarehouseID, Quantity, Unit, BaseQuantity, MovementType, EditDate, MovementDate, ReferenceInfo, ReferenceEntity, ReservationPosID, Price, PosState, ProductInfo, Processmode) " &
                                       "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, 1, @p16, @p17)",
                                       lPosID, lSessionID, oProperties.lProp("DivisionNr", oClientInfo.oClientProperties.lDivisionNr), lProductID,
                                       oProperties.lProp("SourceWarehouseID", 0), oProperties.lProp("TargetWarehouseID", 0),
                                       oProperties.cProp("Quantity", 0), oProperties.sProp("Unit", ""), cBaseQuantity, oProperties.lProp("MovementType", 0),
                                       oProperties.dtProp("EditDate", Date.Now), oProperties.dtProp("MovementDate", Date.Now),
                                       oProperties.sProp("ReferenceInfo", ""), oProperties.sProp("ReferenceEntity", ""), oProperties.lProp("ReservationPosID", 0),
                                       cPrice, oProperties.sProp("ProductInfo", ""), CInt(eProcessMode))

                ' Booking runs after the insert because the journal head refers to the new PosID.
                ' oProperties is only updated once booking has returned.
                If Not mbBook(oClientInfo, lPosID, lProductID, cBaseQuantity, sBaseUnit, cPrice) Then Return False

                ' The Price put back is the one actually booked, which may be the valuation price
                ' rather than the one given.
                oProperties.set_Prop("PosID", lPosID)
                oProperties.set_Prop("SessionID", lSessionID)
                oProperties.set_Prop("Price", cPrice)
                oProperties.set_Prop("PosState", 1)
                Return True
            Catch ex As Exception
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Lagerbuchung konnte nicht gespeichert werden:") & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Cancels the booked position (loaded by bLoad): the journal quantities go back into
        ''' the stock, then journal and position rows are deleted.
        ''' </summary>
        Public Function bRemovePositionDirect(ByVal oClientInfo As ClientInfo) As Boolean
            Dim lPosID As Integer = oProperties.lProp("PosID", 0)
            Dim rs As Recordset

            Try
                ' Every journal line of the position is read, each with its product, warehouse and
                ' variant, so every booked stock change can be undone.
                rs = BTDataAccess.grsQuery(oClientInfo, "SELECT w.WarehouseID, w.VariantID, w.QuantityAdded, w.QuantityRemoved, m.ProductID FROM tdStockJournalWarehouse w INNER JOIN tdStockJournalMain m ON m.JournalMainID = w.JournalMainID WHERE m.PosID=@p0", lPosID)
                Do While Not rs.EOF
                    ' Removed minus Added reverses the booking. A source line (added 0, removed 5)
                    ' gives +5 back to that warehouse, and a target line (added 5, removed 0)
                    ' takes 5 away. The empty unit only matters if a stock row has to be created.
                    mAddStock(oClientInfo, rs("ProductID").lValue, rs("WarehouseID").lValue, rs("VariantID").lValue, rs("QuantityRemoved").cValue - rs("QuantityAdded").cValue, "")
                    rs.MoveNext()
                Loop
                ' Warehouse lines are deleted first because they are found through
                ' tdStockJournalMain. Deleting the heads first would leave these lines
                ' unreachable.
                BTDataAccess.glExecute(oClientInfo, "DELETE FROM tdStockJournalWarehouse WHERE JournalMainID IN (SELECT JournalMainID FROM tdStockJournalMain WHERE PosID=@p0)", lPosID)
                BTDataAccess.glExecute(oClientInfo, "DELETE FROM tdStockJournalMain WHERE PosID=@p0", lPosID)
                BTDataAccess.glExecute(oClientInfo, "DELETE FROM tdStockSessionPos WHERE PosID=@p0", lPosID)
                Return True
            Catch ex As Exception
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Lagerbuchung konnte nicht storniert werden:") & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Books the position: one journal head, and per variant of the variant info (or for
        ''' variant 0 without one) a journal line and the stock change.
        ''' </summary>
        Private Function mbBook(ByVal oClientInfo As ClientInfo, ByVal lPosID As Integer, ByVal lProductID As Integer, ByVal cBaseQuantity As Decimal, ByVal sBaseUnit As String, ByVal cPrice As Decimal) As Boolean
            Dim lJournalMainID As Integer
            Dim lSourceWarehouseID As Integer = oProperties.lProp("SourceWarehouseID", 0)
            Dim lTargetWarehouseID As Integer = oProperties.lProp("TargetWarehouseID", 0)
            Dim colParts As New List(Of KeyValuePair(Of Integer, Decimal))
            Dim oVariantInfo As New StockVariants.VariantInfo
            Dim oVarPos As StockVariants.VariantInfoPos
            Dim cVarSum As Decimal

            ' The split into variants comes from the ProductInfo XML. Empty text, text that is not
            ' a variant info, or a quantity sum of 0 all fall back to one part for variant 0 with
            ' the whole base quantity.
            If oProperties.sProp("ProductInfo", "") <> "" Then
                If oVariantInfo.bSetXml(oProperties.sProp("ProductInfo", ""), True) Then
                    For Each oVarPos In oVariantInfo.VariantPositions
                        cVarSum += oVarPos.cQuantity
                    Next
                    ' Variant quantities are given in the position's unit; they share the base
                    ' quantity in proportion.
                    For Each oVarPos In oVariantInfo.VariantPositions
                        ' Each variant gets its share of the base quantity. For example, with base
                        ' 24 and variant quantities 1 and 3, cVarSum is 4, so the parts are 24·1/4
                        ' = 6 and 24·3/4 = 18. A variant with quantity 0 still gets a part of 0.
                        If cVarSum <> 0 Then colParts.Add(New KeyValuePair(Of Integer, Decimal)(oVarPos.lVariantID, cBaseQuantity * oVarPos.cQuantity / cVarSum))
                    Next
                End If
            End If
            If colParts.Count = 0 Then colParts.Add(New KeyValuePair(Of Integer, Decimal)(0, cBaseQuantity))

            ' Exactly one journal head is written per position. It carries the price and the base
            ' unit, and each journal line below hangs on it.
            lJournalMainID = RecordID.glGetNextRecordID(oClientInfo, "tdStockJournalMain")
            BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdStockJournalMain (JournalMainID, PosID, ProductID, MovementDate, Price, Unit) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                                   lJournalMainID, lPosID, lProductID, oProperties.dtProp("MovementDate", Date.Now), cPrice, sBaseUnit)

            ' For each part, the source warehouse gets a "removed" line and a negative stock
            ' change, and the target gets an "added" line and a positive change. A transfer of the
            ' 6/18 example therefore writes four journal lines and four stock changes.
            For Each oPart As KeyValuePair(Of Integer, Decimal) In colParts
                If lSourceWarehouseID <> 0 Then
                    mWriteJournal(oClientInfo, lJournalMainID, lSourceWarehouseID, oPart.Key, 0, oPart.Value, sBaseUnit)
                    mAddStock(oClientInfo, lProductID, lSourceWarehouseID, oPart.Key, -oPart.Value, sBaseUnit)
                End If
                If lTargetWarehouseID <> 0 Then
                    mWriteJournal(oClientInfo, lJournalMainID, lTargetWarehouseID, oPart.Key, oPart.Value, 0, sBaseUnit)
                    mAddStock(oClientInfo, lProductID, lTargetWarehouseID, oPart.Key, oPart.Value, sBaseUnit)
                End If
            Next
            ' No path in the method returns False. Database errors surface as exceptions and are
            ' caught in bSavePositionDirect.
            Return True
        End Function

        Private Sub mWriteJournal(ByVal oClientInfo As ClientInfo, ByVal lJournalMainID As Integer, ByVal lWarehouseID As Integer, ByVal lVariantID As Integer, ByVal cAdded As Decimal, ByVal cRemoved As Decimal, ByVal sUnit As String)
            ' Each line draws its own ID. As mbBook calls it, one of the two quantities is always
            ' 0, which is the form bRemovePositionDirect reverses.
            BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdStockJournalWarehouse (JournalWarehouseID, JournalMainID, WarehouseID, VariantID, QuantityAdded, QuantityRemoved, Unit) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                                   RecordID.glGetNextRecordID(oClientInfo, "tdStockJournalWarehouse"), lJournalMainID, lWarehouseID, lVariantID, cAdded, cRemoved, sUnit)
        End Sub

        ''' <summary>
        ''' Changes the stock of a product in a warehouse (per variant) by cDelta base units,
        ''' creating the stock rows on first use.
        ''' </summary>
        Private Shared Sub mAddStock(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lWarehouseID As Integer, ByVal lVariantID As Integer, ByVal cDelta As Decimal, ByVal sBaseUnit As String)
            Dim lStockMainID As Integer

            ' tdStockMain holds one running total per product across all warehouses and variants.
            ' The lookup taking 0 as "no row" is what triggers the creation below.
            lStockMainID = BTDataAccess.glScalarInt(oClientInfo, "SELECT StockMainID FROM tdStockMain WHERE ProductID=@p0", lProductID)
            If lStockMainID = 0 Then
                lStockMainID = RecordID.glGetNextRecordID(oClientInfo, "tdStockMain")
                BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdStockMain (StockMainID, ProductID, Quantity) VALUES (@p0, @p1, 0)", lStockMainID, lProductID)
            End If
            ' The total is changed before the warehouse row. Both must move by the same delta, or
            ' the product total and the sum that StockProductInfo reads from tdStockWarehouses
            ' drift apart.
            BTDataAccess.glExecute(oClientInfo, "UPDATE tdStockMain SET Quantity = Quantity + @p0 WHERE StockMainID=@p1", cDelta, lStockMainID)

            ' The warehouse row for this warehouse and variant is created with quantity 0 first,
            ' so a single UPDATE serves both new and existing rows. The unit is only written when
            ' the row is created.
            If BTDataAccess.glScalarInt(oClientInfo, "SELECT COUNT(*) FROM tdStockWarehouses WHERE StockMainID=@p0 AND WarehouseID=@p1 AND VariantID=@p2", lStockMainID, lWarehouseID, lVariantID) = 0 Then
                BTDataAccess.glExecute(oClientInfo, "INSERT INTO tdStockWarehouses (StockWarehouseID, StockMainID, WarehouseID, VariantID, WarehouseQuantity, WarehouseUnit) VALUES (@p0, @p1, @p2, @p3, 0, @p4)",
                                       RecordID.glGetNextRecordID(oClientInfo, "tdStockWarehouses"), lStockMainID, lWarehouseID, lVariantID, sBaseUnit)
            End If
            ' The change is not checked against the stock on hand, so a removal can take
            ' WarehouseQuantity below 0.
            BTDataAccess.glExecute(oClientInfo, "UPDATE tdStockWarehouses SET WarehouseQuantity = WarehouseQuantity + @p0 WHERE StockMainID=@p1 AND WarehouseID=@p2 AND VariantID=@p3", cDelta, lStockMainID, lWarehouseID, lVariantID)
        End Sub

    End Class

End Namespace
