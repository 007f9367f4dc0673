' Builds and removes print jobs for production orders. glCreatePrintEntries opens a transaction
' and creates a tdPPSPrintJobs header through glGetPPSPrintJobID when none is passed. It then
' walks the order's position tree recursively: mbCreateStockEntries writes product rows through
' glAddNewStockEntry, and mbCreateWorkprocessEntries writes time rows through
' glAddNewWorkprocessEntry, both into tdPPSPrintJobPositions, and both raise the print state of
' the positions they write for. The print variant's CreateData and CreateTypeCheck fields choose
' which walks run and what already recorded amount is deducted. gbDeletePrintJob reverses a job by
' lowering print states and deleting its rows, and the last three methods maintain
' tdPPSPrintVariantReports.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.PPS

''' <summary>
''' Holds only shared members and no fields, so all context travels in ClientInfo and the ID
''' parameters of each call.
''' </summary>
Public Class PPSOrderPrintFunctions

    ''' <summary>
    ''' Returns the print job ID on success and 0 on any failure, after rolling back its
    ''' transaction. lPPSOrderPosID = 0 prints the whole order; otherwise only the given position
    ''' and its subtree are printed. A nonzero lPPSPrintJobID appends rows to that job and keeps the
    ''' lMainPPSOrderID given, which is how a linked suborder joins its parent's job.
    ''' </summary>
    Public Shared Function glCreatePrintEntries(oclientinfo As ClientInfo, lPPSOrderID As Integer, lPPSOrderPosID As Integer, cQuantity As Decimal, lPPSPrintJobID As Integer, lMainPPSOrderID As Integer, bWithRelatingSuborders As Boolean, lPrintVariantID As Integer) As Integer

        Try

            Dim oPPSOrder As New PPSOrder
            Dim oPPSOrderPos As New PPSOrderPos

            ' The transaction begins before the header insert, so a failure later in this call
            ' also rolls back the new tdPPSPrintJobs row.
            oclientinfo.oDataConn.gbBeginTrans(oclientinfo)

            Dim oRecordset As Recordset
            ' When no variant row matches, ePrintData keeps the enum's default value and only the
            ' branches that compare equal to it run.
            oRecordset = DataMethods.grsGetDBRecordsetCache(oclientinfo, "*", "tdPPSPrintVariants", "PrintVariantID=" & lPrintVariantID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)

            Dim ePrintData As PPSEnums.wfEnumPPSOrderPrintCreateData

            If oRecordset.EOF = False Then ePrintData = oRecordset("CreateData").lValue

            ' A zero job ID marks the outermost call: a new header is inserted and this order
            ' becomes the main order recorded for the whole job.
            If lPPSPrintJobID = 0 Then
                lPPSPrintJobID = glGetPPSPrintJobID(oclientinfo, lPPSOrderID, cQuantity)
                lMainPPSOrderID = lPPSOrderID
            End If

            If lPPSOrderPosID = 0 Then

                'Auftrag laden
                If oPPSOrder.bLoad(oclientinfo, lPPSOrderID, False, True) = False Then
                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                    glCreatePrintEntries = 0
                    Exit Function
                End If

                ' All runs both walks, Products only the stock walk and Workprocesses only the
                ' time walk. Passing Nothing as the position makes each walk start at the order's
                ' top-level positions with the full cQuantity.
                If ePrintData = PPSEnums.wfEnumPPSOrderPrintCreateData.wfEnumPPSOrderPrintCreateDataAll Or ePrintData = PPSEnums.wfEnumPPSOrderPrintCreateData.wfEnumPPSOrderPrintCreateDataProducts Then
                    If mbCreateStockEntries(oclientinfo, lPPSOrderID, Nothing, oPPSOrder.oPositions, cQuantity, lPPSPrintJobID, lMainPPSOrderID, bWithRelatingSuborders, lPrintVariantID) = False Then
                        oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                        glCreatePrintEntries = 0
                        Exit Function
                    End If
                End If

                If ePrintData = PPSEnums.wfEnumPPSOrderPrintCreateData.wfEnumPPSOrderPrintCreateDataAll Or ePrintData = PPSEnums.wfEnumPPSOrderPrintCreateData.wfEnumPPSOrderPrintCreateDataWorkprocesses Then
                    If mbCreateWorkprocessEntries(oclientinfo, lPPSOrderID, Nothing, oPPSOrder.oPositions, cQuantity, lPPSPrintJobID, lMainPPSOrderID, bWithRelatingSuborders, lPrintVariantID) = False Then
                        oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                        glCreatePrintEntries = 0
                        Exit Function
                    End If
                End If

            Else
                'Auftragsposition laden
                If oPPSOrderPos.bLoad(oclientinfo, lPPSOrderPosID, True) = False Then
                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                    glCreatePrintEntries = 0
                    Exit Function
                End If

                ' Here the walk starts at the loaded position itself, so that position gets its
                ' own entry before its child positions are visited.
                If ePrintData = PPSEnums.wfEnumPPSOrderPrintCreateData.wfEnumPPSOrderPrintCreateDataAll Or ePrintData = PPSEnums.wfEnumPPSOrderPrintCreateData.wfEnumPPSOrderPrintCreateDataProducts Then
                    If mbCreateStockEntries(oclientinfo, lPPSOrderID, oPPSOrderPos, oPPSOrderPos.oPositions, cQuantity, lPPSPrintJobID, lMainPPSOrderID, bWithRelatingSuborders, lPrintVariantID) = False Then
                        oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                        glCreatePrintEntries = 0
                        Exit Function
                    End If
                End If

                If ePrintData = PPSEnums.wfEnumPPSOrderPrintCreateData.wfEnumPPSOrderPrintCreateDataAll Or ePrintData = PPSEnums.wfEnumPPSOrderPrintCreateData.wfEnumPPSOrderPrintCreateDataWorkprocesses Then
                    If mbCreateWorkprocessEntries(oclientinfo, lPPSOrderID, oPPSOrderPos, oPPSOrderPos.oPositions, cQuantity, lPPSPrintJobID, lMainPPSOrderID, bWithRelatingSuborders, lPrintVariantID) = False Then
                        oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                        glCreatePrintEntries = 0
                        Exit Function
                    End If
                End If

            End If

            ' Commit happens only after every selected walk succeeded; callers treat the returned
            ' 0 as failure, so the job ID is the only success signal.
            oclientinfo.oDataConn.gbCommitTrans(oclientinfo)
            glCreatePrintEntries = lPPSPrintJobID

            Exit Function

        Catch ex As Exception
            ' Any exception rolls back the whole transaction, including rows already written by
            ' earlier positions of the walk.
            oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Bei dem Erzeugen der Druckinformationen ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Same as the full overload with bWithRelatingSuborders False. mbCreateStockEntries uses it
    ''' for a linked suborder, so that suborder's own suborders are not followed and the chain stops
    ''' after one level.
    ''' </summary>
    Public Shared Function glCreatePrintEntries(oclientinfo As ClientInfo, lPPSOrderID As Integer, lPPSOrderPosID As Integer, cQuantity As Decimal, lPPSPrintJobID As Integer, lMainPPSOrderID As Integer, lPrintVariantID As Integer) As Integer
        Return glCreatePrintEntries(oclientinfo, lPPSOrderID, lPPSOrderPosID, cQuantity, lPPSPrintJobID, lMainPPSOrderID, False, lPrintVariantID)
    End Function
    ''' <summary>
    ''' Undoes a print job inside one transaction: for each of its position rows the position's
    ''' StatePrint is lowered by the row's BaseQuantity, then all position rows and the header are
    ''' deleted. Example: StatePrint 10 and a row with BaseQuantity 4 reset the state to 6. Returns
    ''' False and rolls back if any state reset fails or an exception occurs.
    ''' </summary>
    Public Shared Function gbDeletePrintJob(oclientinfo As ClientInfo, lPPSPrintJobID As Integer) As Boolean
        Try

            oclientinfo.oDataConn.gbBeginTrans(oclientinfo)
            Dim oRecordset As Recordset
            oRecordset = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdPPSPrintJobPositions", "PPSPrintJobID=" & lPPSPrintJobID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)

            While oRecordset.EOF = False
                Dim oPPSOrderPos As New PPSOrderPos
                ' The position is loaded fresh for each row, so a position listed in several rows
                ' is reduced once per row, each time from its current state.
                oPPSOrderPos.bLoad(oclientinfo, oRecordset("PPSOrderPosID").lValue, True, False)
                If PPSOrderPosStateFunctions.gbReSetOrderPosPrintState(oclientinfo, oPPSOrderPos, oPPSOrderPos.oStates.cProp("StatePrint", 0) - oRecordset("BaseQuantity").cValue) = False Then
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Beim Löschen eines Drückauftrages konnte eine Statusmenge nicht zurückgesetzt werden."))
                    oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
                    Return False
                End If
                oRecordset.MoveNext()
            End While
            ' Child rows are deleted before the header, so the header stays present until no
            ' position rows refer to it.
            DataMethods2.glDBDelete(oclientinfo, "tdPPSPrintJobPositions", "PPSPrintJobID=" & lPPSPrintJobID)
            DataMethods2.glDBDelete(oclientinfo, "tdPPSPrintJobs", "PPSPrintJobID=" & lPPSPrintJobID)
            oclientinfo.oDataConn.gbCommitTrans(oclientinfo)
            Return True
        Catch ex As Exception
            oclientinfo.oDataConn.gbRollbackTrans(oclientinfo)
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Bei dem Löschen eines Drückauftrages ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Recursive walk: a product or component position gets one stock row and a raised print state,
    ''' then cQuantity is turned into a per-base-unit amount and each child receives that amount
    ''' times the child's BaseComponentQuantity. Example: cQuantity 10 with BaseComponentQuantity 2
    ''' gives 5, so a child with BaseComponentQuantity 3 receives 15. With oPos Nothing the quantity
    ''' passes to the top positions unchanged. Returns False on the first failure and leaves the
    ''' rollback to glCreatePrintEntries.
    ''' </summary>
    Private Shared Function mbCreateStockEntries(oClientInfo As ClientInfo, lPPSOrderID As Integer, oPos As PPSOrderPos, oPositions As PPSOrderPositions, cQuantity As Decimal, lPPSPrintJobID As Integer, lMainPPSOrderID As Integer, bWithRelatingSuborders As Boolean, lPrintVariantID As Integer) As Boolean

        Try

            Dim cBaseQuantiy As Decimal

            Dim iProducetype As Integer
            Dim ePrintData As PPSEnums.wfEnumPPSOrderPrintCreateData

            ' A position whose bShowConfirm returns False is skipped together with its whole
            ' subtree, while its siblings are still visited by the caller's loop.
            If oPos IsNot Nothing Then
                'Anzeigemenge muss nicht ermittelt werden, wenn anseige vom Benutzer ausgegraut
                If oPos.bShowConfirm(oClientInfo) = False Then Return True
                If (oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct Or oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent) Then

                    Dim oRecordset As Recordset
                    oRecordset = DataMethods.grsGetDBRecordsetCache(oClientInfo, "*", "tdPPSPrintVariants", "PrintVariantID=" & lPrintVariantID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)

                    Dim ePrintType As PPSEnums.wfEnumPPSOrderPrintCreateType

                    If oRecordset.EOF = False Then
                        ePrintType = oRecordset("CreateTypeCheck").lValue
                        ePrintData = oRecordset("CreateData").lValue
                    End If

                    ' CreateTypeCheck decides what is deducted from the requested quantity:
                    ' nothing, the State4 amount, or what was already printed. Example with
                    ' CheckStatePrint: cQuantity 10 and StatePrint 4 give 6; StatePrint 12 gives
                    ' -2, which the next line clamps to 0, so a zero-quantity row is still
                    ' written. If no case matches, cBaseQuantiy stays 0.
                    Select Case ePrintType
                        Case PPSEnums.wfEnumPPSOrderPrintCreateType.wfEnumPPSOrderPrintCreateTypeCheckNoState
                            cBaseQuantiy = cQuantity
                        Case PPSEnums.wfEnumPPSOrderPrintCreateType.wfEnumPPSOrderPrintCreateTypeCheckState4
                            cBaseQuantiy = cQuantity - oPos.oStates.cProp("State4", 0)
                        Case PPSEnums.wfEnumPPSOrderPrintCreateType.wfEnumPPSOrderPrintCreateTypeCheckStatePrint
                            cBaseQuantiy = cQuantity - oPos.oStates.cProp("StatePrint", 0)
                    End Select

                    If cBaseQuantiy < 0 Then cBaseQuantiy = 0

                    ' Component positions without a suborder whose ExternalProduction is 3 get no
                    ' stock row, print state change or suborder handling; their children are still
                    ' visited below.
                    If Not (oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent And oPos.oMember.lProp("PPSSubOrderID", 0) = 0 And oPos.oMember.lProp("ExternalProduction", 0) = 3) Then

                        If (oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeProduct Or oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeComponent) Then

                            iProducetype = glAddNewStockEntry(oClientInfo, lPPSPrintJobID, lPPSOrderID, oPos.oMember.lProp("PPSOrderPosID", 0), oPos.oMember.lProp("ReferenceKeyID", 0), oPos.oMember.lProp("ReferenceKeyVariantID", 0), cBaseQuantiy, oPos.oMember.sProp("PosUnit", ""))
                            ' glAddNewStockEntry returns the new row ID, or 0 after adding the
                            ' reason to oErrors.
                            If iProducetype = 0 Then Return False
                        End If

                        ' The print state is raised by the full cQuantity, not by the deducted
                        ' cBaseQuantiy.
                        If PPSOrderPosStateFunctions.gbSetOrderPosPrintState(oClientInfo, oPos, cQuantity) = False Then Return False

                        'Unterauftrag berücksichtigen
                        If oPos.oMember.lProp("PPSSubOrderID", 0) <> 0 And bWithRelatingSuborders = True Then
                            'Ist der Unterauftrag an die Zielposition gebunden, dann ist für den Unterauftrag auch eine Produktion zu erfassen.

                            If oPos.oMember.lProp("KeepTogether", 0) = True Then

                                ' A suborder kept together with this position is printed into the
                                ' same job. It is loaded only to obtain its scrap factor, and its
                                ' quantity is cBaseQuantiy scaled by that factor, e.g. 6 × 1.05 =
                                ' 6.3.
                                Dim oSubOrder As New PPSOrder
                                If oSubOrder.bLoad(oClientInfo, oPos.oMember.lProp("PPSSubOrderID", 0), True, True) = False Then Return False
                                Dim cScrapfactor As Decimal = PPSOrderFunctions.gcGetOrderScrapFactor(oClientInfo, oSubOrder)

                                ' The nested call begins and commits its own transaction on the
                                ' same connection while this walk's transaction is still open; a 0
                                ' result aborts this walk too.
                                If glCreatePrintEntries(oClientInfo, oPos.oMember.lProp("PPSSubOrderID", 0), 0, cScrapfactor * cBaseQuantiy, lPPSPrintJobID, lMainPPSOrderID, lPrintVariantID) = 0 Then Return False

                            End If
                        End If
                    End If
                End If
                ' The per-base-unit amount is recomputed from the full cQuantity for every shown
                ' position, so state deductions made above do not shrink the children's
                ' quantities. A BaseComponentQuantity of 0 makes this Decimal division throw,
                ' which the Catch logs before returning False.
                cBaseQuantiy = cQuantity / oPos.oMember.cProp("BaseComponentQuantity", 0)
            Else
                cBaseQuantiy = cQuantity
            End If

            ' A zero amount, e.g. a zero top-level quantity, stops the descent, so no rows are
            ' written for the subtree.
            If cBaseQuantiy <> 0 Then
                For Each oPPSOrderPos As PPSOrderPos In oPositions
                    If mbCreateStockEntries(oClientInfo, lPPSOrderID, oPPSOrderPos, oPPSOrderPos.oPositions, cBaseQuantiy * oPPSOrderPos.oMember.cProp("BaseComponentQuantity", 0), lPPSPrintJobID, lMainPPSOrderID, bWithRelatingSuborders, lPrintVariantID) = False Then Return False
                Next
            End If

            Return True

        Catch ex As Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Erzeugen der Lagereinträge ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserts one product row into tdPPSPrintJobPositions and returns its new ID. Each required ID
    ''' must be nonzero, otherwise the reason is added to oErrors and 0 is returned. Quantity is
    ''' stored as given with its unit, and BaseQuantity holds the same amount converted to the
    ''' product's base unit.
    ''' </summary>
    Public Shared Function glAddNewStockEntry(oClientInfo As ClientInfo, lPPSPrintJobID As Integer, lPPSOrderID As Integer, lPPSOrderPosID As Integer, lProductID As Integer, lVariantID As Integer, cQuantity As Decimal, sUnit As String) As Integer
        Try

            Dim cQuantityBaseQuantity As Decimal

            'ID
            Dim lLogID As Integer
            'sql statement
            Dim sSQL As String

            'check data
            If lPPSOrderID = 0 Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Druckposition wurde kein Produktionsauftrag übergeben."))
                Return 0
            End If
            If lPPSOrderPosID = 0 Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Druckposition wurde keine Auftragsposition übergeben."))
                Return 0
            End If
            If lProductID = 0 Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Druckposition wurde kein Artikel übergeben."))
                Return 0
            End If
            If lPPSPrintJobID = 0 Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Druckposition wurde kein Druckauftrag übergeben."))
                Return 0
            End If

            ' A blank unit falls back to the product's BaseUnit, so the stored unit and the
            ' conversion below use the same unit.
            If sUnit = "" Then
                sUnit = DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" & lProductID, "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)
            End If

            ' The converted amount is taken from cQuantityBaseQuantity after this call and written
            ' as the row's BaseQuantity.
            BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToBaseUnit(oClientInfo, cQuantity, sUnit, lProductID, cQuantityBaseQuantity)

            'add log
            lLogID = RecordID.glGetNextRecordID(oClientInfo, "tdPPSPrintJobPositions")

            sSQL = "INSERT tdPPSPrintJobPositions(" & _
                   "PPSPrintJobPosID," & _
                   "PPSPrintJobID," & _
                   "PPSOrderID," & _
                   "PPSOrderPosID," & _
                   "ProductID," & _
                   "MainVariantID," & _
                   "Quantity," & _
                   "Unit," & _
                   "BaseQuantity)" & _
                   " VALUES(" & _
                   "$1$," & _
                   "$2$," & _
                   "$3$," & _
                   "$4$," & _
                   "$5$," & _
                   "$6$," & _
                   "$7$," & _
                   "$8$," & _
                   "$9$)"

            ' Placeholders are replaced one by one; numbers go in through Str, which always writes
            ' a period as the decimal separator, and text goes through gsStr2Sql.
            sSQL = Replace(sSQL, "$1$", lLogID, True)
            sSQL = Replace(sSQL, "$2$", lPPSPrintJobID, True)
            sSQL = Replace(sSQL, "$3$", lPPSOrderID, True)
            sSQL = Replace(sSQL, "$4$", lPPSOrderPosID, True)
            sSQL = Replace(sSQL, "$5$", lProductID, True)
            sSQL = Replace(sSQL, "$6$", lVariantID, True)
            sSQL = Replace(sSQL, "$7$", Str(cQuantity), True)
            sSQL = Replace(sSQL, "$8$", gsStr2Sql(sUnit), True)
            sSQL = Replace(sSQL, "$9$", Str(cQuantityBaseQuantity), True)

            DataMethods2.glDBExecute(oClientInfo, sSQL)

            'return
            Return lLogID

        Catch ex As Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Druckposition ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Same recursive walk as mbCreateStockEntries but for workprocess positions: each time record
    ''' of such a position can give one row with its time scaled by the quantity, after which the
    ''' print state is raised by cQuantity. cQuantity is divided by the position's
    ''' BaseComponentQuantity and multiplied by each child's, as in the stock walk. Returns False on
    ''' the first failing load, insert or state update.
    ''' </summary>
    Private Shared Function mbCreateWorkprocessEntries(oClientInfo As ClientInfo, lPPSOrderID As Integer, oPos As PPSOrderPos, oPositions As PPSOrderPositions, cQuantity As Decimal, lPPSPrintJobID As Integer, lMainPPSOrderID As Integer, bWithRelatingSuborders As Boolean, lPrintVariantID As Integer) As Boolean

        Try

            Dim cBaseQuantity As Decimal

            Dim cTimeFactor As Decimal
            Dim iWorkType As Integer
            Dim cTimeValue As Decimal
            Dim cBaseTimeValue As Decimal

            If oPos IsNot Nothing Then
                'Anzeigemenge muss nicht ermittelt werden, wenn anzeige vom Benutzer ausgegraut ist.
                If oPos.bShowConfirm(oClientInfo) = False Then Return True

                ' Times are loaded for every shown position, even one that is not a workprocess,
                ' and a failed load stops the whole walk.
                If oPos.bLoadTimes(oClientInfo) = False Then Return False
                If (oPos.lComponentPosTypeID = PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess) Then

                    Dim oRecordset As Recordset
                    oRecordset = DataMethods.grsGetDBRecordsetCache(oClientInfo, "*", "tdPPSPrintVariants", "PrintVariantID=" & lPrintVariantID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceDefault)

                    Dim ePrintType As PPSEnums.wfEnumPPSOrderPrintCreateType

                    If oRecordset.EOF = False Then
                        ePrintType = oRecordset("CreateTypeCheck").lValue
                    End If

                    ' cBaseTimeValue is the quantity already covered; it is subtracted below for
                    ' per-process and per-unit times, while fixed-all times ignore it.
                    Select Case ePrintType
                        Case PPSEnums.wfEnumPPSOrderPrintCreateType.wfEnumPPSOrderPrintCreateTypeCheckNoState
                            cBaseTimeValue = 0
                        Case PPSEnums.wfEnumPPSOrderPrintCreateType.wfEnumPPSOrderPrintCreateTypeCheckState4
                            cBaseTimeValue = oPos.oStates.cProp("State4", 0)
                        Case PPSEnums.wfEnumPPSOrderPrintCreateType.wfEnumPPSOrderPrintCreateTypeCheckStatePrint
                            cBaseTimeValue = oPos.oStates.cProp("StatePrint", 0)
                    End Select


                    ' For each time record the factor starts at 0 and the flags are checked in
                    ' order, so a later flag overrides an earlier one, and a record with no flag
                    ' set gives factor 0 and no row.
                    For Each oPPSOrderPosTime As PPSOrderPosTime In oPos.oTimes

                        cTimeFactor = 0

                        ' A fixed-all time is charged once: factor 1 unless tdPPSJournalTimes
                        ' already holds a booking for this position and time record, then 0. A
                        ' record with ID 0 always gets factor 1.
                        If oPPSOrderPosTime.oMember.bProp("IsFixedAll", False) = True Then
                            If oPPSOrderPosTime.oMember.lProp("PPSOrderPosTimeID", 0) <> 0 Then
                                If DataMethods.glGetDBValue(oClientInfo, "PPSJournalTimePosID", "tdPPSJournalTimes", "PPSOrderPosID=" & oPos.oMember.lProp("PPSOrderPosID", 0) & " and PPSOrderPosTimeID=" & oPPSOrderPosTime.oMember.lProp("PPSOrderPosTimeID", 0), 0, PublicEnums.wfEnumDataSources.wfDataSourceDefault) > 0 Then
                                    cTimeFactor = 0
                                Else
                                    cTimeFactor = 1
                                End If
                            Else
                                cTimeFactor = 1
                            End If
                        End If

                        If oPPSOrderPosTime.oMember.bProp("IsFixedPerProcess", False) = True Then
                            ' Example: cQuantity 100, cBaseTimeValue 20 and ComponentQuantity 40
                            ' give a factor of 2. A ComponentQuantity of 0 throws here and ends in
                            ' the Catch.
                            cTimeFactor = (cQuantity - cBaseTimeValue) / oPos.oMember.cProp("ComponentQuantity", 0)
                        End If

                        If oPPSOrderPosTime.oMember.bProp("IsTimePerUnit", False) = True Then
                            ' Example: with the same numbers the per-unit factor is 80.
                            cTimeFactor = cQuantity - cBaseTimeValue
                        End If

                        ' Example: factor 80 and BaseTimeValue 0.5 give 40. This product is stored
                        ' as the row's BaseTimeValue and converted into the record's TimeUnit for
                        ' TimeValue.
                        cBaseQuantity = cTimeFactor * oPPSOrderPosTime.oMember.cProp("BaseTimeValue", 0)

                        If cBaseQuantity <> 0 Then

                            cTimeValue = PPSOrderScheduleFunctions.gcConvert2TargetTimeValue(oClientInfo, cBaseQuantity, oPPSOrderPosTime.oMember.sProp("TimeUnit", ""))

                            iWorkType = glAddNewWorkprocessEntry(oClientInfo, lPPSPrintJobID, lPPSOrderID, oPos.oMember.lProp("PPSOrderPosID", 0), oPPSOrderPosTime.oMember.lProp("PPSOrderPosTimeID", 0), oPPSOrderPosTime.oMember.lProp("ResourceID", 0), oPPSOrderPosTime.oMember.lProp("TimeTypeID", 0), cTimeValue, oPPSOrderPosTime.oMember.sProp("TimeUnit", ""), cBaseQuantity, cTimeFactor)
                            If iWorkType = 0 Then Return False
                        End If
                    Next


                    If PPSOrderPosStateFunctions.gbSetOrderPosPrintState(oClientInfo, oPos, cQuantity) = False Then Return False
                End If
                ' Unlike the stock walk, cQuantity itself is overwritten here, and this happens
                ' for every shown position, not only workprocesses.
                cQuantity = cQuantity / oPos.oMember.cProp("BaseComponentQuantity", 0)
            End If

            If cQuantity <> 0 Then
                For Each oPPSOrderPos As PPSOrderPos In oPositions
                    If mbCreateWorkprocessEntries(oClientInfo, lPPSOrderID, oPPSOrderPos, oPPSOrderPos.oPositions, cQuantity * oPPSOrderPos.oMember.cProp("BaseComponentQuantity", 0), lPPSPrintJobID, lMainPPSOrderID, bWithRelatingSuborders, lPrintVariantID) = False Then Return False
                Next
            End If

            Return True

        Catch ex As Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Erzeugen der Arbeitsgangeinträge ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserts one time row into tdPPSPrintJobPositions and returns its new ID, or 0 after adding
    ''' the reason to oErrors. Order, position, time type and job IDs must be nonzero, while time
    ''' record and resource IDs are stored as given, including 0. BaseTimeUnit is always written as
    ''' 's'.
    ''' </summary>
    Public Shared Function glAddNewWorkprocessEntry(oClientInfo As ClientInfo, lPPSPrintJobID As Integer, lPPSOrderID As Integer, lPPSOrderPosID As Integer, lPPSOrderPosTimeID As Integer, lResourceID As Integer, lTimeTypeID As Integer, cTimeValue As Decimal, sTimeUnit As String, cBaseTimeValue As Decimal, cTimeFactor As Decimal) As Integer
        Try

            'ID
            Dim lLogID As Integer
            'sql statement
            Dim sSQL As String

            'check data
            If lPPSOrderID = 0 Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Druckposition wurde kein Produktionsauftrag übergeben."))
                Return 0
            End If
            If lPPSOrderPosID = 0 Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Druckposition wurde keine Auftragsposition übergeben."))
                Return 0
            End If
            If lTimeTypeID = 0 Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Druckposition wurde kein Zeittyp übergeben."))
                Return 0
            End If
            If lPPSPrintJobID = 0 Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Druckposition wurde kein Druckauftrag übergeben."))
                Return 0
            End If

            'add log
            lLogID = RecordID.glGetNextRecordID(oClientInfo, "tdPPSPrintJobPositions")

            sSQL = "INSERT tdPPSPrintJobPositions(" & _
                   "PPSPrintJobPosID," & _
                   "PPSPrintJobID," & _
                   "PPSOrderID," & _
                   "PPSOrderPosID," & _
                   "PPSOrderPosTimeID," & _
                   "ResourceID," & _
                   "TimeTypeID," & _
                   "TimeValue," & _
                   "TimeUnit," & _
                   "BaseTimeValue," & _
                   "BaseTimeUnit," & _
                   "TimeFactor)" & _
                   " VALUES(" & _
                   "$1$," & _
                   "$2$," & _
                   "$3$," & _
                   "$4$," & _
                   "$5$," & _
                   "$6$," & _
                   "$7$," & _
                   "$8$," & _
                   "$9$," & _
                   "$10$," & _
                   "$11$," & _
                   "$12$)"

            ' '$1$' cannot match inside '$10$', '$11$' or '$12$', so the order of these
            ' replacements does not change the result.
            sSQL = Replace(sSQL, "$1$", lLogID, True)
            sSQL = Replace(sSQL, "$2$", lPPSPrintJobID, True)
            sSQL = Replace(sSQL, "$3$", lPPSOrderID, True)
            sSQL = Replace(sSQL, "$4$", lPPSOrderPosID, True)
            sSQL = Replace(sSQL, "$5$", lPPSOrderPosTimeID, True)
            sSQL = Replace(sSQL, "$6$", lResourceID, True)
            sSQL = Replace(sSQL, "$7$", lTimeTypeID, True)
            sSQL = Replace(sSQL, "$8$", Str(cTimeValue), True)
            sSQL = Replace(sSQL, "$9$", gsStr2Sql(sTimeUnit), True)
            sSQL = Replace(sSQL, "$10$", Str(cBaseTimeValue), True)
            sSQL = Replace(sSQL, "$11$", gsStr2Sql("s"), True)
            sSQL = Replace(sSQL, "$12$", Str(cTimeFactor), True)

            DataMethods2.glDBExecute(oClientInfo, sSQL)

            'return
            Return lLogID

        Catch ex As Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bei dem Einfügen einer Druckposition ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Despite the Get prefix, each call inserts a new tdPPSPrintJobs header stamped with the
    ''' current time and user and returns its ID; 0 means the insert failed and the reason is in
    ''' oErrors.
    ''' </summary>
    Public Shared Function glGetPPSPrintJobID(oclientinfo As ClientInfo, lPPSOrderID As Integer, cQuantity As Decimal) As Integer
        Try
            Dim lLogID As integer
            Dim sSQL As String

            ' The ID is reserved before the insert so the same value can be written into the row
            ' and returned to the caller.
            lLogID = RecordID.glGetNextRecordID(oclientinfo, "tdPPSPrintJobs")

            sSQL = "INSERT tdPPSPrintJobs(PPSPrintJobID,PrintDate,PrintUser,MainPPSOrderID, Quantity) VALUES($1$,$2$,$3$,$4$,$5$)"

            sSQL = Replace(sSQL, "$1$", lLogID, True)
            sSQL = Replace(sSQL, "$2$", gsDateTime2Sql(DateTime.Now), True)
            sSQL = Replace(sSQL, "$3$", gsStr2Sql(oclientinfo.oClientProperties.sCurrentUser), True)
            sSQL = Replace(sSQL, "$4$", lPPSOrderID, True)
            sSQL = Replace(sSQL, "$5$", Str(cQuantity), True)

            DataMethods2.glDBExecute(oclientinfo, sSQL)

            Return lLogID

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Bei dem Einfügen einer Druckauftrags ist ein unbekannter Fehler aufgeteten:") & ex.Message)
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Links a custom report to a print variant by inserting a tdPPSPrintVariantReports row;
    ''' returns the new link ID, or 0 with the reason in oErrors.
    ''' </summary>
    Public Shared Function glAddPrintVariantReport(oClientInfo As ClientInfo, lPrintVariantID As Integer, lCustomReportID As Integer) As Integer
        Try

            Dim lLogID As Integer
            Dim sSQL As String

            lLogID = RecordID.glGetNextRecordID(oClientInfo, "tdPPSPrintVariantReports")
            sSQL = "INSERT tdPPSPrintVariantReports(PrintVariantReportID,PrintVariantID,CustomReportID) VALUES($1$,$2$,$3$)"
            sSQL = Replace(sSQL, "$1$", lLogID, True)
            sSQL = Replace(sSQL, "$2$", lPrintVariantID, True)
            sSQL = Replace(sSQL, "$3$", lCustomReportID, True)
            DataMethods2.glDBExecute(oClientInfo, sSQL)

            Return lLogID

        Catch ex As Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Unbekannter Fehler beim Hinzufügen eines Report zur Druckvariante") & ex.Message)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Deletes one link row by its ID and returns True whenever glDBDelete does not throw, whatever
    ''' number of rows it removed.
    ''' </summary>
    Public Shared Function gbDeletePrintVariantReport(oClientInfo As ClientInfo, lPrintVariantReportID As Integer) As Boolean
        Try
            Dim sWhere As String
            sWhere = "PrintVariantReportID=$1$"
            sWhere = Replace(sWhere, "$1$", lPrintVariantReportID, True)

            DataMethods2.glDBDelete(oClientInfo, "tdPPSPrintVariantReports", sWhere)

            Return True
        Catch ex As Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Unbekannter Fehler beim löschen eines Report aus der Druckvariante") & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets one column of a link row to a text value. The column name goes into the SQL as written,
    ''' so it is accepted only when non-empty and made of letters, digits and underscores:
    ''' 'CustomReportID' passes, 'Name;x' is rejected with an error and False. The value always
    ''' passes through gsStr2Sql as text.
    ''' </summary>
    Public Shared Function gbUpdatePrintVariantReport(oClientInfo As ClientInfo, lPrintVariantReportID As Integer, sField As String, sValue As String) As Boolean
        Try
            Dim sWhere As String
            Dim sSet As String
            sWhere = "PrintVariantReportID=$1$"
            sWhere = Replace(sWhere, "$1$", lPrintVariantReportID, True)

            ' The Like pattern matches any name that contains at least one character outside A-Z,
            ' a-z, 0-9 and underscore.
            If sField = "" OrElse sField Like "*[!A-Za-z0-9_]*" Then
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Ungültiger Feldname beim aktualisieren eines Report aus der Druckvariante"))
                Return False
            End If

            sSet = sField & " = " & DataTools.gsStr2Sql(sValue)

            DataMethods2.glDBUpdate(oClientInfo, "tdPPSPrintVariantReports", sSet, sWhere)

            Return True
        Catch ex As Exception
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Unbekannter Fehler beim aktualisieren eines Report aus der Druckvariante") & ex.Message)
            Return False
        End Try
    End Function

End Class
