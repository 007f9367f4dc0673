' Turns a production order's pending confirmation rows, held per order position and per current
' user in temporary tables, into permanent stock movements and journal entries, and can remove
' them again. For stock, gbSaveMovements reads each temp row and resolves its variant XML, either
' from the reservation or through gsGetVariantInfo. It then books a stock session position with
' glSaveMovement, using the one session per order that glGetSessionID finds or creates and stores
' on tdPPSOrders, and writes the journal row with its variant and serial-number child rows through
' gbSaveJournal. gbDeleteMovements reverses this per stock position: it removes the position, any
' session left empty and the journal rows. Before saving, the dialog helpers and gbSetVariantInfo
' edit a temp row's VariantInfo and Quantity. PPSOrderConfirmTimeFunctions copies temp time rows
' into tdPPSJournalTimes and stamps the matching provisional pre-confirmations with the new
' journal ID.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Xml
Imports dorrador.BusinessTasks.Stock.StockMain
Imports dorrador.BusinessTasks.Stock.StockVariants
Imports dorrador.BusinessTasks.Stock.StockReservation
Imports dorrador.BusinessTasks.Base.ProductUnits

''' <summary>
''' Holds only Shared functions and no fields; all state passes through the database tables and the
''' ClientInfo argument, whose error list collects translated messages whenever a function returns
''' False, 0 or an empty string.
''' </summary>
Public Class PPSOrderConfirmStockFunctions


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Speichern der unbestätigten Lagerpositionen (TempPPSConfirmStock) als tdstockSessionPos
    ''' </summary>
    ''' <param name="lPPSOrderID">PPSOrder</param>
    ''' <param name="lPPSOrderPosID">PPSOrderPos</param>
    ''' <returns>Boolean</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function gbSaveMovements(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer, ByVal lPPSJournalID As Integer) As Boolean

        Dim lStockSessionID As Integer
        Dim lMovementID As Integer
        ' Filled ByRef by glSaveMovement with the price stored on the new stock position, then
        ' handed to gbSaveJournal so the journal row carries the same price.
        Dim cMovementPrice As Decimal
        Dim cQuantity As Decimal
        Dim lProductID As Integer
        Dim rs As Recordset
        Dim lWarehouseID As Integer
        Dim lTempPPSConfirmStockID As Integer
        Dim lReservationPosID As Integer

        'Notice: For procution , wird baueigenen tdStockSessions referenziert 

        lStockSessionID = glGetSessionID(oclientinfo, lPPSOrderID)
        ' Only temp rows entered by the current user are booked, so pending rows that other users
        ' hold for the same order position stay untouched.
        rs = grsGetDBRecordset(oclientinfo, "*", "tsTempPPSConfirmStock", "PPSOrderPosID=" & lPPSOrderPosID & " AND UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser))

        While Not rs.EOF

            lProductID = rs.Item("ProductID").lValue
            cQuantity = rs.Item("Quantity").cValue
            Dim sUnit As String = rs.Item("Unit").sValue
            lWarehouseID = rs.Item("WarehouseID").lValue
            ' The query already filtered on this position ID, so reassigning it from the row
            ' leaves the value unchanged.
            lPPSOrderPosID = rs.Item("PPSOrderPosID").lValue
            lTempPPSConfirmStockID = rs.Item("TempPPSConfirmStockID").lValue
            lReservationPosID = rs.Item("ReservationPosID").lValue

            'Varianten
            Dim sVarinatDef As String
            ' Rows tied to a reservation take their variant XML from that reservation position.
            ' Other rows read or build it from the temp row, and the open recordset is passed
            ' along so gsGetVariantInfo does not query the row again.
            If lReservationPosID <> 0 Then
                sVarinatDef = ReservationFunctions.gsXMLGetVariantInfo(oclientinfo, lReservationPosID)
            Else
                sVarinatDef = gsGetVariantInfo(oclientinfo, lTempPPSConfirmStockID, cQuantity, rs)
            End If

            ' A zero quantity creates no stock position. gbSaveJournal checks the row's Quantity
            ' itself and writes nothing in that case, so a zero row leaves no trace.
            If cQuantity <> 0 Then
                lMovementID = glSaveMovement(oclientinfo, lStockSessionID, lPPSOrderPosID, lProductID, sVarinatDef, lWarehouseID, _
                                         cQuantity, sUnit, lReservationPosID, cMovementPrice)
                ' The loop stops at the first failed row; rows booked before it stay booked and
                ' are not undone here.
                If lMovementID = 0 Then Return False
            End If

            'Journal
            If Not gbSaveJournal(oclientinfo, rs, lMovementID, lPPSJournalID, cMovementPrice, sVarinatDef) Then Return False


            rs.MoveNext()
        End While

        ' Also returns True when the user has no pending rows for the position.
        Return True

    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Stornieren der Lagerbewegungen (für Produktion)
    ''' </summary>
    ''' <param name="lPPSOrderID">PPSOrderID</param>
    ''' <param name="lPPSOrderPosID">PPSOrderPosID</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>Falls lPPSOrderPosID = -1 alle Positionen löschen</remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function gbDeleteMovements(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer) As Boolean

        Dim lPosID As Integer
        Dim lSessionID As Integer
        Dim oStockSession As StockSession
        Dim oStockSessionPos As StockSessionPos
        Dim rs As Recordset

        ' With -1, positions referenced to the whole order (ReferenceEntity 'PPSOrders') are
        ' selected. Otherwise the filter matches positions that glSaveMovement writes with the
        ' order position ID and ReferenceEntity 'PPSOrderPositions'.
        If lPPSOrderPosID = -1 Then
            'Wann kommt es vor, dass man alle Lagerpositionen löschen will?
            rs = grsGetDBRecordset(oclientinfo, "PosID, SessionID", "tdStockSessionPos", _
            "ReferenceInfo=" & lPPSOrderID & " AND ReferenceEntity='PPSOrders'")
        Else
            rs = grsGetDBRecordset(oclientinfo, "PosID, SessionID", "tdStockSessionPos", _
           "ReferenceInfo=" & lPPSOrderPosID & " AND ReferenceEntity='PPSOrderPositions'")
        End If

        While Not rs.EOF

            lPosID = rs.Item("PosID").lValue
            lSessionID = rs.Item("SessionID").lValue

            ' The position is loaded by its ID so the removal call works on its full stored data,
            ' not only the key.
            oStockSessionPos = New StockSessionPos
            oStockSessionPos.oProperties.Prop("PosID") = lPosID
            oStockSessionPos.bLoad(oclientinfo)
            If Not oStockSessionPos.bRemovePositionDirect(oclientinfo) Then Return False

            'Session löschen (alle Session haben nur eine Position)
            If glGetDBCount(oclientinfo, "tdStockSessionPos", "SessionID=" & lSessionID) = 0 Then
                ' The session is removed only when its position count has reached zero.
                ' glGetSessionID reuses one session for every movement of an order, so a shared
                ' session survives until its last position is gone.
                oStockSession = New StockSession()
                If Not oStockSession.bRemoveSessionDirect(oclientinfo, lSessionID) Then Return False
            End If

            'Journal löschen 
            If Not gbDeleteJournal(oclientinfo, lPosID) Then Return False


            rs.MoveNext()
        End While

        Return True

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Bestehende oder bei Bedarf Sessionanlegen
    ''' </summary>
    ''' <returns>Integer SessionID</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function glGetSessionID(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer) As Integer

        Dim lSessionID As Integer
        Dim oStockSession As New StockSession
        Dim rs As Recordset
        Dim sPPSOrderNumber As String

        'vorhanden
        rs = grsGetDBRecordset(oclientinfo, "PPSOrderNumber,StockSessionID", "tdPPSOrders", "PPSOrderID=" & lPPSOrderID)

        ' An unknown order ID logs a translated error and yields 0 instead of a session ID.
        If rs.EOF Then
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Lagerbuchung: Den PPSAuftrag gibt es nicht."))
            Return 0
        End If

        lSessionID = rs.Item("StockSessionID").lValue

        ' An existing session is reused, so all stock movements of one order collect in a single
        ' session.
        If lSessionID <> 0 Then
            Return lSessionID
        End If

        sPPSOrderNumber = rs.Item("PPSOrderNumber").sValue

        'Neu anlegen
        oStockSession.bInit(oclientinfo)
        ' The description joins the translated label and the order number, for example "PPS
        ' Auftrag 1234" for order number 1234 when no translation applies.
        oStockSession.oProperties.Prop("SessionDesc") = gsTranslate(oclientinfo, "PPS Auftrag") & " " & sPPSOrderNumber
        oStockSession.oProperties.Prop("EditDate") = DateTime.Now
        oStockSession.oProperties.Prop("MovementDate") = DateTime.Now
        ' Uses the same removal movement type that glSaveMovement sets on each position, so the
        ' session and its positions agree.
        oStockSession.oProperties.Prop("MovementType") = PPSOrderFunctions.glGetStockMovementTypeRemove(oclientinfo)
        oStockSession.oProperties.Prop("Processmode") = Stock.StockMovement.PublicEnums.wfEnumStockProcessModes.wfStockProcessDependent
        oStockSession.oProperties.Prop("UserName") = oclientinfo.oClientProperties.sCurrentUser
        oStockSession.oProperties.Prop("DivisionNr") = oclientinfo.oClientProperties.lDivisionNr
        ' -1 is the Visual Basic value of True, so the session is flagged read-only.
        oStockSession.oProperties.Prop("ReadOnly") = -1

        ' On failure tdPPSOrders keeps StockSessionID 0, so the next call tries to create the
        ' session again.
        If Not oStockSession.bCreateSessionDirect(oclientinfo) Then Return 0
        lSessionID = oStockSession.oProperties.lProp("SessionID", 0)

        'SessionID setzten
        glDBUpdate(oclientinfo, "tdPPSOrders", "StockSessionID=" & lSessionID, "PPSOrderID=" & lPPSOrderID)

        ' The new ID was written to tdPPSOrders just before this return, so later calls for the
        ' same order take the reuse branch instead of creating another session.
        Return lSessionID

    End Function


    ''' -----------------------------------------------------------------------------
    ''' <param name="lStockSessionID">Die Lagersession</param>
    ''' <param name="lPPSOrderPosID">Die PPS-Auftragsposition</param>
    ''' <param name="lProductID">Article ID</param>
    ''' <returns>Integer PosID</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function glSaveMovement(ByVal oclientinfo As ClientInfo, ByVal lStockSessionID As Integer, ByVal lPPSOrderPosID As Integer, _
            ByVal lProductID As Integer, ByVal sVariantInfo As String, ByVal lWarehouseID As Integer, ByVal cQuantity As Decimal, _
            ByVal sUnit As String, ByVal lReservationPosID As Integer, ByRef cPrice As Decimal) As Integer

        Dim lPosID As Integer
        Dim oStockSessionPos As StockSessionPos

        ' Builds one stock removal position in the given session, drawn from the given source
        ' warehouse and linked back to the order position through ReferenceInfo and
        ' ReferenceEntity; gbDeleteMovements looks positions up by these two fields.
        oStockSessionPos = New StockSessionPos
        oStockSessionPos.oProperties.Prop("SessionID") = lStockSessionID
        oStockSessionPos.oProperties.Prop("DivisionNr") = oclientinfo.oClientProperties.lDivisionNr
        oStockSessionPos.oProperties.Prop("ProductID") = lProductID
        oStockSessionPos.oProperties.Prop("SourceWarehouseID") = lWarehouseID
        oStockSessionPos.oProperties.Prop("Quantity") = cQuantity
        oStockSessionPos.oProperties.Prop("Unit") = sUnit
        oStockSessionPos.oProperties.Prop("MovementType") = PPSOrderFunctions.glGetStockMovementTypeRemove(oclientinfo)
        oStockSessionPos.oProperties.Prop("EditDate") = DateTime.Now
        oStockSessionPos.oProperties.Prop("MovementDate") = DateTime.Now
        oStockSessionPos.oProperties.Prop("ReferenceInfo") = lPPSOrderPosID
        oStockSessionPos.oProperties.Prop("ReferenceEntity") = "PPSOrderPositions"
        oStockSessionPos.oProperties.Prop("ReservationPosID") = lReservationPosID
        ' New positions start with PosState 0.
        oStockSessionPos.oProperties.Prop("PosState") = 0

        '--- Varianten Info in oProperties schreiben
        oStockSessionPos.oProperties.Prop("ProductInfo") = sVariantInfo

        ' Saved in dependent process mode, matching the session's Processmode; a failed save
        ' returns 0, which gbSaveMovements treats as failure.
        If Not oStockSessionPos.bSavePositionDirect(oclientinfo, lStockSessionID, Stock.StockMovement.PublicEnums.wfEnumStockProcessModes.wfStockProcessDependent) Then
            Return 0
        End If

        ' The PosID is assigned during the save and read back from the object's properties; 0 is
        ' the fallback if none was set.
        lPosID = oStockSessionPos.oProperties.lProp("PosID", 0)

        ' Price is not set above, so the value stored by the save is read back from
        ' tdStockSessionPos and returned through the ByRef cPrice.
        cPrice = gcGetDBValue(oclientinfo, "Price", "tdStockSessionPos", "PosID=" & lPosID)

        Return lPosID

    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Journaleinträge (Lager) mit Varianten und Seriennummern schreiben
    ''' </summary>
    ''' <param name="lPosID">Die Lagerposition</param>
    ''' -----------------------------------------------------------------------------
    Public Shared Function gbSaveJournal(ByVal oclientinfo As ClientInfo, ByVal rs As Recordset, ByVal lPosID As Integer, _
        ByVal lPPSJournalID As Integer, ByVal cPrice As Decimal, ByVal sVariantInfo As String) As Boolean


        Dim sColName As String = ""
        Dim sValues As String = ""
        Dim lPPSJournalStockPosID As Integer
        Dim lPPSJournalStockPosVariantID As Integer
        Dim oDynamicObject As DynamicObject
        Dim oVariantOld As VariantInfo
        Dim oVarPos As VariantInfoPos
        Dim rsJournalStocks As Recordset
        Dim cBaseQuantity As Decimal
        Dim sSql As String
        Dim sIdentString As String
        Try

            'Wenn Quantity = 0 dann kein Datensatz schreiben
            If rs.Item("Quantity").cValue = 0 Then Return True

            ' The condition 1=2 matches no rows, so this recordset only supplies the
            ' tdPPSJournalStocks column layout that gbBuildInsertExpression uses to build the
            ' insert.
            rsJournalStocks = grsGetDBRecordset(oclientinfo, "*", "tdPPSJournalStocks", "1=2", "", "")

            If Not rs.EOF Then

                sColName = ""
                sValues = ""
                ' The journal ID is taken before the insert because the variant child rows below
                ' need it as their parent key.
                lPPSJournalStockPosID = glGetNextRecordID(oclientinfo, "tdPPSJournalStocks")
                oDynamicObject = New DynamicObject
                ' The dynamic object is seeded from the current temp row, then the journal keys,
                ' stock position and price are set over those values.
                DynamicObjectTools.gbInit(oDynamicObject, rs)
                oDynamicObject.Prop("PPSJournalStockPosID") = lPPSJournalStockPosID
                oDynamicObject.Prop("PPSJournalID") = lPPSJournalID
                oDynamicObject.Prop("StockPosID") = lPosID
                oDynamicObject.Prop("Price") = cPrice
                ' BaseQuantity is Quantity converted to the product's base unit; with a unit
                ' defined as 12 base units, Quantity 2 stores BaseQuantity 24.
                ProductUnit.gbConvertToBaseUnit(oclientinfo, oDynamicObject.cProp("Quantity"), oDynamicObject.sProp("Unit"), oDynamicObject.lProp("ProductID"), cBaseQuantity)
                oDynamicObject.Prop("BaseQuantity") = cBaseQuantity

                Call DynamicObjectTools.gbBuildInsertExpression(oclientinfo, oDynamicObject, rsJournalStocks, "", sColName, sValues)

                sSql = "INSERT tdPPSJournalStocks(" & sColName & ") VALUES(" & sValues & ")"

                Call glDBExecute(oclientinfo, sSql)

                ' Variant rows are written only when variant XML exists; non-variant products stop
                ' after the single journal row.
                If sVariantInfo <> "" Then
                    'Varianten vorhanden

                    oVariantOld = New VariantInfo
                    oVariantOld.bSetXml(sVariantInfo, True)

                    ' Each variant position becomes one tdPPSJournalStockVariants row under the
                    ' journal row, carrying its own variant ID and quantity.
                    For Each oVarPos In oVariantOld.VariantPositions

                        lPPSJournalStockPosVariantID = glGetNextRecordID(oclientinfo, "tdPPSJournalStockVariants")
                        sSql = "INSERT tdPPSJournalStockVariants(PPSJournalStockPosVariantID,PPSJournalStockPosID,PPSJournalID,VariantID,Quantity) VALUES($1$,$2$,$3$,$4$,$5$)"
                        sSql = StringFunctions.Replace(sSql, "$1$", lPPSJournalStockPosVariantID, True)
                        sSql = StringFunctions.Replace(sSql, "$2$", lPPSJournalStockPosID, True)
                        sSql = StringFunctions.Replace(sSql, "$3$", lPPSJournalID, True)
                        sSql = StringFunctions.Replace(sSql, "$4$", oVarPos.lVariantID, True)
                        sSql = StringFunctions.Replace(sSql, "$5$", DataTypeFunctions.Str(oVarPos.cQuantity), True)
                        Call glDBExecute(oclientinfo, sSql)

                        ' IdentGroups is a semicolon-separated list; "5;7" yields two
                        ' serial-number rows with IdentGroup 5 and 7, both linked to this variant
                        ' row.
                        If oVarPos.sIdentGroups <> "" Then
                            'Seriennummern vorhanden

                            Dim sIdentSplit() As String = StringFunctions.Split(oVarPos.sIdentGroups, ";")


                            For Each sIdentString In sIdentSplit

                                ' Entries whose integer value is 0 are skipped and produce no
                                ' serial-number row.
                                If DataTypeFunctions.glCInt(sIdentString) <> 0 Then
                                    sSql = "INSERT tdPPSJournalStockSerialNumbers(PPSJournalStockPosVariantID ,IdentGroup ) VALUES($1$,$2$)"
                                    sSql = StringFunctions.Replace(sSql, "$1$", lPPSJournalStockPosVariantID, True)
                                    sSql = StringFunctions.Replace(sSql, "$2$", DataTypeFunctions.glCInt(sIdentString), True)
                                    Call glDBExecute(oclientinfo, sSql)
                                End If
                            Next
                        End If


                    Next

                End If


            End If
            Return True
        Catch ex As Exception
            ' Any exception is logged with its message and turned into False; rows inserted before
            ' the exception remain in the tables.
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Bei dem Erstellen der Jourlaneinträge (Lager) ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False


        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Journaleinträge löschen
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function gbDeleteJournal(ByVal oclientinfo As ClientInfo, ByVal lPosID As Integer) As Boolean

        Try

            ' Children go first, found by joining up to tdPPSJournalStocks on StockPosID. Deleting
            ' the parent rows earlier would leave the serial-number and variant rows with nothing
            ' to join on, so they could no longer be found by stock position.
            Call glDBDelete(oclientinfo, "tdPPSJournalStockSerialNumbers FROM tdPPSJournalStockSerialNumbers inner join tdPPSJournalStockVariants on tdPPSJournalStockSerialNumbers.PPSJournalStockPosVariantID = tdPPSJournalStockVariants.PPSJournalStockPosVariantID inner join tdPPSJournalStocks on tdPPSJournalStockVariants.PPSJournalStockPosID= tdPPSJournalStocks.PPSJournalStockPosID", "StockPosID=" & lPosID)
            Call glDBDelete(oclientinfo, "tdPPSJournalStockVariants FROM tdPPSJournalStockVariants   inner join tdPPSJournalStocks on tdPPSJournalStockVariants.PPSJournalStockPosID= tdPPSJournalStocks.PPSJournalStockPosID", "StockPosID=" & lPosID)
            Call glDBDelete(oclientinfo, "tdPPSJournalStocks", "StockPosID=" & lPosID)

            Return True

        Catch ex As Exception
            ' A failure in any of the three deletes is logged and returns False; deletes that
            ' already ran are not rolled back.
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Bei dem Löschen der Jourlaneinträge (Lager) ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <param name="cSetQuantity">Falls man eine neu VariantInfo aufbauen will die neue Menge</param>
    Public Shared Function gsGetVariantInfo(ByVal oclientinfo As ClientInfo, ByVal lTempPPSConfirmStockID As Integer, ByVal cSetQuantity As Decimal) As String
        ' Passing Nothing makes the full overload load the temp row by its ID.
        Return gsGetVariantInfo(oclientinfo, lTempPPSConfirmStockID, cSetQuantity, Nothing)
    End Function

    Public Shared Function gsGetVariantInfo(ByVal oclientinfo As ClientInfo, ByVal lTempPPSConfirmStockID As Integer, ByVal cSetQuantity As Decimal, ByVal rsTemp As Recordset) As String

        Dim cQuantity As Decimal
        Dim sVariantInfo As String = ""

        Try

            ' A recordset from the caller is used at its current row; gbSaveMovements passes its
            ' loop cursor. Otherwise only the four needed columns are loaded for the given ID.
            If rsTemp Is Nothing Then
                rsTemp = grsGetDBRecordset(oclientinfo, "VariantInfo,Quantity,ProductID,MainVariantID", "tsTempPPSConfirmStock", _
                                                        "TempPPSConfirmStockID=" & lTempPPSConfirmStockID)
            End If

            If Not rsTemp.EOF Then
                'Wenn die Mengen gleich sind dann nehmen wir die Varianteninfo zwar diese hat schon eine Menge, aber das ist mir egal

                If rsTemp.Item("Quantity").cValue = cSetQuantity Then
                    sVariantInfo = rsTemp.Item("VariantInfo").sValue
                    cQuantity = rsTemp.Item("Quantity").cValue
                Else
                    'mal aus einer anderen Quelle
                    cQuantity = cSetQuantity
                End If
            Else
                cQuantity = cSetQuantity
            End If

            'Falls Varianteninfo nicht vorhanden, dann generieren
            If sVariantInfo = "" Then

                Dim lProductID As Integer = rsTemp.Item("ProductID").lValue
                Dim lMainVarID As Integer = rsTemp.Item("MainVariantID").lValue

                ' The product counts as a variant product when the False call returns more than 0.
                ' When the True call then returns 0, the main variant is the only possible
                ' variant, as the existing comment calls it a finished article.
                If PPSOrderStockFunctions.glProductDimensions(oclientinfo, lProductID, False) > 0 Then
                    'Variantenartikel

                    If PPSOrderStockFunctions.glProductDimensions(oclientinfo, lProductID, True) = 0 Then
                        'Fertigartikel, also eindeutige Varinat

                        Dim oVarianInfo As VariantInfo
                        Dim oVarPos As VariantInfoPos

                        oVarianInfo = New VariantInfo()
                        oVarianInfo.oMember.Prop("MainVariantID") = lMainVarID

                        ' The single position carries the main variant ID and the chosen quantity,
                        ' so gbSaveJournal writes exactly one variant row for it.
                        oVarPos = New VariantInfoPos()
                        oVarPos.cQuantity = cQuantity
                        oVarPos.lVariantID = lMainVarID

                        oVarianInfo.VariantPositions.Add(oVarPos)

                        Return oVarianInfo.sXML(True)
                    Else
                        'Variantenartikel, die im XML Beleg erfasst werden
                        'ansonsten bleibt sVariantInfo leer

                        Dim oVarianInfo As VariantInfo

                        ' For other variant products the XML carries only MainVariantID and no
                        ' positions, so gbSaveJournal writes no variant rows for it.
                        oVarianInfo = New VariantInfo()
                        oVarianInfo.oMember.Prop("MainVariantID") = lMainVarID

                        'Belegfunktionen verarbeiten die MainVariantID
                        Return oVarianInfo.sXML(True)

                    End If

                Else
                    ' Non-variant products return an empty string, which glSaveMovement stores as
                    ' empty ProductInfo and gbSaveJournal treats as no variants.
                    sVariantInfo = ""
                End If

            End If

            Return sVariantInfo


        Catch ex As Exception
            ' Errors are logged and an empty string is returned, the same value a non-variant
            ' product gives.
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei dem Ermitteln der Variantendefinition:") & ex.Message)
            Return ""
        End Try

    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Variantendialog aufrufen um die Bestätigungsmenge zu setzen.
    ''' </summary>
    ''' <param name="sVariantInfo">Die Definition der Variante in XML</param>
    ''' <param name="cQuantity">Aktuell vorgewählte Menge in der TempPPSConfirmStock.Quantity dies sit aber nicht die Summe der Varianten und muss somit übergeben werden</param>
    Public Shared Function gsGetVariantInfoDialog(ByVal oClientInfo As ClientInfo, _
        ByVal lTempPPSConfirmStockID As Integer, ByVal sVariantInfo As String, _
        ByVal cQuantity As Decimal) As String

        Dim lProductID As Integer
        Dim lVarianID As Integer
        Dim lWarehouseID As Integer
        Dim oPPSOrderPos As PPSOrderPos

        oPPSOrderPos = New PPSOrderPos


        Dim rs As Recordset
        rs = grsGetDBRecordset(oClientInfo, "*", "tsTempPPSConfirmStock", "TempPPSConfirmStockID=" & lTempPPSConfirmStockID)

        ' An unknown temp row returns an empty string without opening the dialog.
        If rs.EOF Then
            Return ""
        Else
            ' The quantity handed to the dialog is the temp row's stored Quantity, which replaces
            ' the value passed in.
            cQuantity = rs.Item("Quantity").cValue

            Dim sUnit As String
            sUnit = rs.Item("Unit").sValue
            lWarehouseID = rs.Item("WarehouseID").lValue
            lProductID = rs.Item("ProductID").lValue
            lVarianID = rs.Item("MainVariantID").lValue

            Return PPSOrderStockFunctions.gsGetVariantInfoDialog(oClientInfo, sVariantInfo, lProductID, lVarianID, sUnit, lWarehouseID, cQuantity, False)

        End If


    End Function

    ''' <summary>
    ''' Eintragen der erfassten Menge
    ''' </summary>
    Public Shared Function gbSetVariantInfo(ByVal oclientinfo As ClientInfo, ByVal lTempPPSConfirmStockID As Integer, ByVal sVariantInfo As String) As Boolean

        Dim oXmlDocument As XmlDocument
        Dim oXmlNode As XmlNode

        Dim cTemp As Decimal
        Dim cQuantity As Decimal
        Dim lProductID As Integer
        Dim rs As Recordset
        Dim sUnit As String
        Try

            oXmlDocument = New XmlDocument

            rs = grsGetDBRecordset(oclientinfo, "*", "tsTempPPSConfirmStock", "TempPPSConfirmStockID=" & lTempPPSConfirmStockID)
            sUnit = rs.Item("Unit").sValue
            lProductID = rs.Item("ProductID").lValue

            ' The XML is stored first, even when empty, so the temp row's VariantInfo always
            ' matches what was passed.
            DataMethods2.gbUpdateMemo(oclientinfo, "tsTempPPSConfirmStock", "VariantInfo", sVariantInfo, "TempPPSConfirmStockID=" & lTempPPSConfirmStockID)

            If sVariantInfo <> "" Then
                oXmlDocument.loadXML(sVariantInfo)

                ' Takes the first QuantitySelected element found below any element of the XML.
                oXmlNode = oXmlDocument.selectSingleNode("//*/" & "QuantitySelected")

                If Not oXmlNode Is Nothing Then
                    ' The selected amount is converted into the temp row's unit; 24 base units
                    ' with a unit of 12 base units gives Quantity 2.
                    cTemp = DataTypeFunctions.gcCCur(oXmlNode.text)

                    Call ProductUnit.gbConvertToTargetUnit(oclientinfo, cTemp, sUnit, lProductID, cQuantity)

                End If
            Else
                ' Clearing the XML sets Quantity to 0, and gbSaveMovements then books nothing for
                ' the row. Quantity also stays 0 when the XML has no QuantitySelected element.
                cQuantity = 0
            End If
            glDBUpdate(oclientinfo, "tsTempPPSConfirmStock", "Quantity=" & DataTypeFunctions.Str(cQuantity), "TempPPSConfirmStockID=" & lTempPPSConfirmStockID)

            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "unbekannter Fehler bei dem Setzen der Variantendefinition:") & ex.Message)
            Return False

        End Try
    End Function

End Class

''' <summary>
''' Copies pending time confirmations into the time journal and removes time journal rows; it has
''' only Shared functions and shares no state with the stock class.
''' </summary>
Public Class PPSOrderConfirmTimeFunctions


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Speichern der unbestätigten Zeitpositionen (TempPPSConfirmTimes) als tdPPSJournalTimes
    ''' </summary>
    ''' <param name="lPPSOrderID">PPSOrder</param>
    ''' <param name="lPPSOrderPosID">PPSOrderPos</param>
    ''' <returns>Boolean</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function gbSaveTimes(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer, ByVal lPPSJournalID As Integer) As Boolean

        Dim rs As Recordset
        Dim rsJournalTimes As Recordset
        Dim lPPSJournalTimePosID As Integer
        Dim sColname, sValues As String
        Dim oDynamicObject As DynamicObject
        Dim sSql As String

        Try
            ' The condition 1=2 returns no rows and gives only the tdPPSJournalTimes column layout
            ' needed to build each insert.
            rsJournalTimes = grsGetDBRecordset(oclientinfo, "*", "tdPPSJournalTimes", "1=2", "", "")

            ' Only the current user's pending time rows for the order position are copied, the
            ' same filter that gbSaveMovements uses for stock.
            rs = grsGetDBRecordset(oclientinfo, "*", "tsTempPPSConfirmTimes", "PPSOrderPosID=" & lPPSOrderPosID & " AND UserInitials=" & gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser))

            While Not rs.EOF

                sColname = ""
                sValues = ""
                lPPSJournalTimePosID = glGetNextRecordID(oclientinfo, "tdPPSJournalTimes")
                oDynamicObject = New DynamicObject
                ' Temp columns are taken from the current row, then the journal keys are set over
                ' them.
                DynamicObjectTools.gbInit(oDynamicObject, rs)
                oDynamicObject.Prop("PPSJournalTimePosID") = lPPSJournalTimePosID
                oDynamicObject.Prop("PPSJournalID") = lPPSJournalID
                ' WagePerBaseTime is WagePerTime converted from its WageTimeUnit to the base time
                ' unit, so journal rows with different time units compare on one scale.
                oDynamicObject.Prop("WagePerBaseTime") = PPSOrderScheduleFunctions.gcConvert2TargetTimeValue(oclientinfo, rs.Item("WagePerTime").cValue, rs.Item("WageTimeUnit").sValue)

                Call DynamicObjectTools.gbBuildInsertExpression(oclientinfo, oDynamicObject, rsJournalTimes, "", sColname, sValues)

                sSql = "INSERT tdPPSJournalTimes(" & sColname & ") VALUES(" & sValues & ")"

                Call glDBExecute(oclientinfo, sSql)

                ' Vorläufige Bestätigungsmengen auf definitiv setzen
                glDBUpdate(oclientinfo, "tdPPSPreConfirmTimes", "ConfirmedMode=" & lPPSJournalTimePosID, "PPSOrderPosTimeID=" & rs.Item("PPSOrderPosTimeID").lValue _
                                                                                                  & " and ResourceID=" & rs.Item("ResourceID").lValue _
                                                                                                  & " and TimeTypeID=" & rs.Item("TimeTypeID").lValue _
                                                                                                  & " and ConfirmedMode=-1")
                ' The update above stamps pre-confirmations that still hold ConfirmedMode -1 for
                ' the same order-position time, resource and time type with the new journal row
                ' ID. ConfirmedMode is -1 while provisional and the journal ID once confirmed, so
                ' rows already confirmed are not touched again.
                rs.MoveNext()

            End While

            Return True

        Catch ex As Exception
            ' Rows inserted before an exception stay in the journal; the exception is logged and
            ' False is returned.
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Bei dem Erstellen der Jourlaneinträge (Zeiten) ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False

        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Löschen der Zeitbuchung (für Produktion)
    ''' </summary>
    ''' <param name="lPPSOrderID">PPSOrderID</param>
    ''' <param name="lPPSOrderPosID">PPSOrderPosID</param>
    ''' <returns>Boolean</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function gbDeleteTimes(ByVal oclientinfo As ClientInfo, ByVal lPPSOrderID As Integer, ByVal lPPSOrderPosID As Integer) As Boolean

        Try
            ' Deletes every time journal row of the order position, whatever its journal or user.
            glDBDelete(oclientinfo, "tdPPSJournalTimes", "PPSOrderPosID=" & lPPSOrderPosID)

            Return True
        Catch ex As Exception
            oclientinfo.oErrors.bAdd(gsTranslate(oclientinfo, "Bei dem Löschen der Jourlaneinträge (Zeiten) ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

End Class
