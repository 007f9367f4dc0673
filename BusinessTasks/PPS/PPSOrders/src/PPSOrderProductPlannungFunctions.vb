' ***********************************************************************************************************
' ************  Productionorder Product Planning
' ************
' ***********************************************************************************************************
Option Strict Off
Option Explicit On


Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DateFunctions
Imports dorrador.Sys.Tools.FileFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.NumberFunctions
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.Environment
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Main.Config
Imports dorrador.Sys.Main.Transactions
Imports dorrador.BusinessTasks.PurchaseOrders


''' <summary>
''' Functions for Productplanning of Productionorders
''' </summary>
Public Class PPSOrderProductPlannungFunctions

    ''' <summary>
    ''' Changes Product planning when a PPSOrderPos was changed
    ''' </summary>
    ''' <param name="oclientinfo">client sessioninfo</param>
    ''' <param name="oPPSOrderPos">PPSOrderPos with changed quantity</param>
    ''' <param name="cQuantity">new quantity</param>
    ''' <param name="bIsConfirmed">False: Plan order / True: Production order</param>
    ''' <returns></returns>
    ''' <remarks>the new quantity and the old quantities will be compared and the difference will be added/substracted from the planning values</remarks>
    Friend Shared Function gbOrderPosChangeProductPlanning(ByVal oclientinfo As ClientInfo, ByVal oPPSOrderPos As PPSOrderPos, ByVal cQuantity As Decimal, ByVal bIsConfirmed As Boolean) As Boolean

        ' *************************************************************************
        ' Constants / variables
        ' *************************************************************************

        ' *************************************************************************
        ' Constants / variables (system values)
        ' *************************************************************************
        Dim strPlanningWhere As String
        Dim strSQL As String
        Dim strUpdate As String
        Dim strError As String
        ' Key of the matched tdProductPlanning row; 0 means no row was found, and after an insert
        ' it holds the new key, so the cleanup delete at the end targets the same row on both
        ' paths.
        Dim lPlanningID As Integer
        Dim lVariantID As Integer

        ' *************************************************************************
        ' Constants / variables (values from parameter list)
        ' *************************************************************************
        Dim lPPSOrderID As Integer
        Dim lPPSOrderPosID As Integer
        Dim lProductID As Integer
        Dim dtDeliveryDate As Date

        ' *************************************************************************
        ' CheckErrorCondition Begin
        ' *************************************************************************

        ' *************************************************************************
        ' Code
        ' *************************************************************************
        lPPSOrderID = oPPSOrderPos.oMember.lProp("PPSOrderID", 0)
        lPPSOrderPosID = oPPSOrderPos.oMember.lProp("PPSOrderPosID", 0)
        ' The position's product is read from ReferenceKeyID and ReferenceKeyVariantID, not from
        ' ProductID; every lProp read falls back to 0, which the checks below treat as "not set"
        ' (the variant is not checked, so 0 is stored as is).
        lProductID = oPPSOrderPos.oMember.lProp("ReferenceKeyID", 0)
        lVariantID = oPPSOrderPos.oMember.lProp("ReferenceKeyVariantID", 0)
        dtDeliveryDate = oPPSOrderPos.oMember.dtProp("DeliveryDate", Date.MinValue)

        ' Each missing key stops the method with a translated message added to oclientinfo.oErrors
        ' and a False result; nothing touches the database until all keys and the date have
        ' passed.
        If lPPSOrderID = 0 Then
            strError = gsTranslate(oclientinfo, "Der Dispositionseintrag kann nicht erstellt werden: Auftrag ist nicht gesetzt")
            oclientinfo.oErrors.bAdd(strError)
            Return False
        End If

        If lPPSOrderPosID = 0 Then
            strError = gsTranslate(oclientinfo, "Der Dispositionseintrag kann nicht erstellt werden: Possition ist nicht gesetzt")
            oclientinfo.oErrors.bAdd(strError)
            Return False
        End If

        If lProductID = 0 Then
            strError = gsTranslate(oclientinfo, "Der Dispositionseintrag kann nicht erstellt werden: Artikel ist nicht gesetzt")
            oclientinfo.oErrors.bAdd(strError)
            Return False
        End If

        ' A missing delivery date is only an error when quantity is being added; a zero or
        ' negative change may go ahead without one.
        If dtDeliveryDate = Date.MinValue Then
            If cQuantity > 0 Then
                strError = gsTranslate(oclientinfo, "Der Dispositionseintrag kann nicht erstellt werden: Lieferdatum ist nicht gesetzt")
                oclientinfo.oErrors.bAdd(strError)
                Return False
            Else
                ' Only a zero or negative change reaches this line, so today's date is just a
                ' filler: an existing row keeps its own date because the update below never writes
                ' DeliveryDate, and a negative change with no row yet is inserted and then removed
                ' at once by the cleanup delete (e.g. cQuantity -3 inserts -3, and Quantity<=0
                ' deletes it).
                dtDeliveryDate = Date.Today()
            End If
        End If

        ' A zero change is a no-op; this test sits after the date check so that a zero change
        ' without a date still returns True instead of an error.
        If cQuantity = 0 Then
            Return True
        End If

        Try
            ' *****************************************************
            ' Abfrage, ob für die Position schon ein Dispositionseintrag vorhanden ist
            ' *****************************************************
            strPlanningWhere = "OrderPosID=" & lPPSOrderPosID & " and MainPosID=" & lPPSOrderID & " and PlanningType=6 and IsConfirmed = " & glCInt(bIsConfirmed)
            ' The row is keyed by position, order, PlanningType 6 and the confirmed flag, so a
            ' plan order and a production order for the same position keep separate rows;
            ' glGetDBValue returns the given default 0 when nothing matches.
            lPlanningID = glGetDBValue(oclientinfo, "PlanningID", "tdProductPlanning", strPlanningWhere, 0, Data.PublicEnums.wfEnumDataSources.dbdata)

            If lPlanningID = 0 Then
                ' *****************************************************
                ' neuen Dispositionseintrag erstellen
                ' *****************************************************
                lPlanningID = glGetNextRecordID(oclientinfo, "tdProductPlanning")
                ' Placeholders are closed by a dollar sign on both sides, so replacing "$1$" first
                ' cannot alter "$10$" or "$11$"; the values are put straight into the SQL text.
                strSQL = "INSERT INTO tdProductPlanning(PlanningID,OrderPosID,PlanningType,DivisionNr,ProductID,DeliveryDate,Quantity,MainPosID,VariantID,StateID,IsConfirmed)VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$)"
                strSQL = Replace(strSQL, "$1$", lPlanningID)
                strSQL = Replace(strSQL, "$2$", lPPSOrderPosID)
                ' PlanningType 6 is the same value every lookup and delete in this class filters
                ' on, so rows written here are the only ones those statements see.
                strSQL = Replace(strSQL, "$3$", 6)
                ' The division comes from the session's client properties, not from the order, and
                ' the lookup above does not filter on it.
                strSQL = Replace(strSQL, "$4$", oclientinfo.oClientProperties.lDivisionNr)
                strSQL = Replace(strSQL, "$5$", lProductID)
                strSQL = Replace(strSQL, "$6$", gsDate2Sql(dtDeliveryDate))
                ' Str formats the decimal with a period separator whatever the culture, which
                ' keeps the literal valid SQL; position rows store the change with its own sign,
                ' so a new row for +4 holds 4.
                strSQL = Replace(strSQL, "$7$", Str(cQuantity))
                strSQL = Replace(strSQL, "$8$", lPPSOrderID)
                strSQL = Replace(strSQL, "$9$", lVariantID)
                strSQL = Replace(strSQL, "$10$", 0)
                strSQL = Replace(strSQL, "$11$", glCInt(bIsConfirmed))

                ' A zero result from glDBExecute counts as a failed insert; the message is logged
                ' and the method returns before the cleanup delete.
                If glDBExecute(oclientinfo, strSQL) = 0 Then
                    strError = gsTranslate(oclientinfo, "Der Dispositionseintrag kann nicht erstellt werden: Fehler beim Einfügen")
                    oclientinfo.oErrors.bAdd(strError)
                    Return False
                End If

            Else
                ' *****************************************************
                ' vorhandenen Dispositionseintrag aktualisieren
                ' *****************************************************
                strUpdate = "Quantity = Quantity + " & Str(cQuantity)

                ' The update is relative, so the row collects every change made to the position: a
                ' row holding 8 with cQuantity -3 ends at 5; DeliveryDate and the other columns
                ' keep their stored values.
                If glDBUpdate(oclientinfo, "tdProductPlanning", strUpdate, "PlanningID=" & lPlanningID) = 0 Then
                    strError = gsTranslate(oclientinfo, "Der Dispositionseintrag kann nicht erstellt werden: Fehler beim Aktualisieren")
                    oclientinfo.oErrors.bAdd(strError)
                    Return False
                End If
            End If

            ' Position rows hold positive amounts, so a row that has reached zero or below is
            ' removed (8 with a change of -8 gives 0 and the row goes); the result of glDBDelete
            ' is not checked and the method returns True either way.
            glDBDelete(oclientinfo, "tdProductPlanning", "PlanningID=" & lPlanningID & " and Quantity<=0")
            Return True


        Catch e As Exception
            ' Any exception inside the block ends up here; its message is appended to the
            ' translated prefix and logged with the other errors.
            strError = gsTranslate(oclientinfo, "Der Dispositionseintrag kann nicht erstellt werden:") & e.Message
            oclientinfo.oErrors.bAdd(strError)
            Return False
        End Try

    End Function

    ''' <summary>
    '''  Changes Product planning when a PPSOrder was changed
    ''' </summary>
    ''' <param name="oclientinfo">client sessioninfo</param>
    ''' <param name="oPPSOrder">PPSOrder with changed quantity</param>
    ''' <param name="cQuantity">new quantity</param>
    ''' <param name="bIsConfirmed">False: Plan order / True: Production order</param>
    ''' <returns></returns>
    ''' <remarks>the new quantity and the old quantities will be compared and the difference will be added/substracted from the planning values</remarks>
    Friend Shared Function gbOrderChangeProductPlanning(ByVal oclientinfo As ClientInfo, ByVal oPPSOrder As PPSOrder, ByVal cQuantity As Decimal, ByVal bIsConfirmed As Boolean) As Boolean

        ' *************************************************************************
        ' Constants / variables
        ' *************************************************************************

        ' *************************************************************************
        ' Constants / variables (system values)
        ' *************************************************************************
        Dim strPlanningWhere As String
        Dim strSQL As String
        Dim strUpdate As String
        Dim strError As String
        Dim lPlanningID As Integer
        Dim lVariantID As Integer

        ' *************************************************************************
        ' Constants / variables (values from parameter list)
        ' *************************************************************************
        Dim lPPSOrderID As Integer
        Dim lPPSOrderPosID As Integer
        Dim lProductID As Integer
        Dim dtDeliveryDate As Date

        ' *************************************************************************
        ' CheckErrorCondition Begin
        ' *************************************************************************

        ' *************************************************************************
        ' Code
        ' *************************************************************************
        lPPSOrderID = oPPSOrder.oMember.lProp("PPSOrderID", 0)
        ' The order's own planning row always uses OrderPosID 0, which keeps it apart from
        ' position rows, since those can only be written with a non-zero position ID.
        lPPSOrderPosID = 0
        ' Unlike the position method, the product and variant are read straight from ProductID and
        ' VariantID of the order.
        lProductID = oPPSOrder.oMember.lProp("ProductID", 0)
        lVariantID = oPPSOrder.oMember.lProp("VariantID", 0)
        dtDeliveryDate = oPPSOrder.oMember.dtProp("DeliveryDate", Date.MinValue)


        If lPPSOrderID = 0 Then
            strError = gsTranslate(oclientinfo, "Der Dispositionseintrag kann nicht erstellt werden: Auftrag ist nicht gesetzt")
            oclientinfo.oErrors.bAdd(strError)
            Return False
        End If

        If lProductID = 0 Then
            strError = gsTranslate(oclientinfo, "Der Dispositionseintrag kann nicht erstellt werden: Artikel ist nicht gesetzt")
            oclientinfo.oErrors.bAdd(strError)
            Return False
        End If

        ' Here the delivery date is required for every change, including zero and negative ones,
        ' because an existing row has its DeliveryDate overwritten by the update below.
        If dtDeliveryDate = Date.MinValue Then
            strError = gsTranslate(oclientinfo, "Der Dispositionseintrag kann nicht erstellt werden: Lieferdatum ist nicht gesetzt")
            oclientinfo.oErrors.bAdd(strError)
            Return False
        End If



        Try
            ' *****************************************************
            ' Abfrge, ob für den Artikel schon Dispositionseinträge vorhanden sind
            ' Select query check whether planning was already written for the selected product
            ' *****************************************************
            ' Case Planningtable = 'tdProductPlanning' and MainPosID=OrderID and OrderPosID=Current Order Position and PlanningType= Productionorder(6)
            strPlanningWhere = "OrderPosID=" & lPPSOrderPosID & " and MainPosID=" & lPPSOrderID & " and ProductID=" & lProductID & " and VariantID=" & lVariantID & " and PlanningType=6 and IsConfirmed = " & glCInt(bIsConfirmed)
            ' Besides the keys used for positions, the filter also matches ProductID and
            ' VariantID, so a row is only reused when product and variant are the same as those
            ' now on the order.
            lPlanningID = glGetDBValue(oclientinfo, "PlanningID", "tdProductPlanning", strPlanningWhere, 0, Data.PublicEnums.wfEnumDataSources.dbdata)

            If lPlanningID = 0 Then
                ' With no row yet a zero change needs no insert; with an existing row a zero
                ' change still runs the update, which then only moves the row to the new delivery
                ' date.
                If cQuantity = 0 Then Return True
                ' *****************************************************
                ' neuen Dispositionseintrag erstellen
                ' create new planning entry
                ' *****************************************************
                lPlanningID = glGetNextRecordID(oclientinfo, "tdProductPlanning")
                strSQL = "INSERT INTO tdProductPlanning(PlanningID,OrderPosID,PlanningType,DivisionNr,ProductID,DeliveryDate,Quantity,MainPosID,VariantID,StateID,IsConfirmed)VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$)"
                strSQL = Replace(strSQL, "$1$", lPlanningID)
                strSQL = Replace(strSQL, "$2$", lPPSOrderPosID)
                strSQL = Replace(strSQL, "$3$", 6)
                strSQL = Replace(strSQL, "$4$", oclientinfo.oClientProperties.lDivisionNr)
                strSQL = Replace(strSQL, "$5$", lProductID)
                strSQL = Replace(strSQL, "$6$", gsDate2Sql(dtDeliveryDate))
                ' The order's row stores the change negated, the opposite sign to position rows:
                ' cQuantity 10 is written as Str(-10) = "-10".
                strSQL = Replace(strSQL, "$7$", Str(-1 * cQuantity))
                strSQL = Replace(strSQL, "$8$", lPPSOrderID)
                strSQL = Replace(strSQL, "$9$", lVariantID)
                strSQL = Replace(strSQL, "$10$", 0)
                strSQL = Replace(strSQL, "$11$", glCInt(bIsConfirmed))

                If glDBExecute(oclientinfo, strSQL) = 0 Then
                    strError = gsTranslate(oclientinfo, "Der Dispositionseintrag kann nicht erstellt werden: Fehler beim Einfügen")
                    oclientinfo.oErrors.bAdd(strError)
                    Return False
                End If

            Else
                ' *****************************************************
                ' vorhandenen Dispositionseintrag aktualisieren
                ' update existing planning entry
                ' *****************************************************
                strUpdate = "Quantity = Quantity + " & Str(-1 * cQuantity) & ",DeliveryDate=" & gsDate2Sql(dtDeliveryDate)

                ' The negated change is added and the delivery date is replaced in the same
                ' statement: a row holding -10 with cQuantity 4 becomes -14 and takes the order's
                ' current date.
                If glDBUpdate(oclientinfo, "tdProductPlanning", strUpdate, "PlanningID=" & lPlanningID) = 0 Then
                    strError = gsTranslate(oclientinfo, "Der Dispositionseintrag kann nicht erstellt werden: Fehler beim Aktualisieren")
                    oclientinfo.oErrors.bAdd(strError)
                    Return False
                End If
            End If

            ' *****************************************************
            ' Dispositionseintrag löschen falls Menge 0
            ' delete planning entry if in case quantity 0
            ' *****************************************************
            glDBDelete(oclientinfo, "tdProductPlanning", "PlanningID=" & lPlanningID & " and Quantity>=0")
            Return True

        Catch e As Exception
            strError = gsTranslate(oclientinfo, "Der Dispositionseintrag kann nicht erstellt werden:") & e.Message
            oclientinfo.oErrors.bAdd(strError)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Deletes a planning entry of an Order Position
    ''' </summary>
    ''' <param name="oclientinfo">clientinfo sessioninfo</param>
    ''' <param name="oPPSOrderPos">pponsorderpos where the planning entry has to be deleted</param>
    ''' <param name="bIsConfirmed">False: Plan order / True: Production order</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function gbOrdePosClearProductPlanning(ByVal oclientinfo As ClientInfo, ByVal oPPSOrderPos As PPSOrderPos, ByVal bIsConfirmed As Boolean) As Boolean

        ' *************************************************************************
        ' Constants / variables
        ' *************************************************************************

        ' *************************************************************************
        ' Constants / variables (system values)
        ' *************************************************************************
        Dim streSede As String
        Dim strError As String

        ' *************************************************************************
        ' Constants / variables (values from parameter list)
        ' *************************************************************************
        Dim lPPSOrderPosID As Integer

        ' *************************************************************************
        ' CheckErrorCondition Begin
        ' *************************************************************************

        ' *************************************************************************
        ' Code
        ' *************************************************************************
        lPPSOrderPosID = oPPSOrderPos.oMember.lProp("PPSOrderPosID", 0)

        ' Without a position key no delete is issued, since the filter below would otherwise match
        ' rows with OrderPosID 0, which is the key the order-level rows use.
        If lPPSOrderPosID = 0 Then
            strError = gsTranslate(oclientinfo, "Der Dispositionseintrag kann nicht gelöscht werden: Auftrag ist nicht gesetzt")
            oclientinfo.oErrors.bAdd(strError)
            Return False
        End If

        Try
            ' The filter is on the position key, type and confirmed flag only; MainPosID is not
            ' part of it, so every type-6 row with this OrderPosID and flag is removed.
            streSede = "OrderPosID=" & lPPSOrderPosID & " and PlanningType=6 and IsConfirmed=" & glCInt(bIsConfirmed)

            ' The return value of glDBDelete is not checked, so the method reports True both when
            ' rows were removed and when none matched.
            glDBDelete(oclientinfo, "tdProductPlanning", streSede)

            Return True

        Catch e As Exception
            strError = gsTranslate(oclientinfo, "Der Dispositionseintrag kann nicht gelöscht werden:") & e.Message
            oclientinfo.oErrors.bAdd(strError)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Deletes the planning entry of an Order 
    ''' </summary>
    ''' <param name="oclientinfo">clientinfo sessioninfo</param>
    ''' <param name="oPPSOrder">Order whose Planning entry has to be deleted</param>
    ''' <param name="bIsConfirmed">False: Plan order / True: Production order</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function gbOrderClearProductPlanning(ByVal oclientinfo As ClientInfo, ByVal oPPSOrder As PPSOrder, ByVal bIsConfirmed As Boolean) As Boolean

        ' *************************************************************************
        ' Constants / variables
        ' *************************************************************************

        ' *************************************************************************
        ' Constants / variables (system values)
        ' *************************************************************************
        Dim strPlanningWhere As String
        Dim strError As String

        ' *************************************************************************
        ' Constants / variables (values from parameter list)
        ' *************************************************************************
        Dim lPPSOrderID As Integer
        ' *************************************************************************
        ' CheckErrorCondition Begin
        ' *************************************************************************

        ' *************************************************************************
        ' Code
        ' *************************************************************************
        lPPSOrderID = oPPSOrder.oMember.lProp("PPSOrderID", 0)

        If lPPSOrderID = 0 Then
            strError = gsTranslate(oclientinfo, "Der Dispositionseintrag kann nicht gelöscht werden: Auftrag ist nicht gesetzt")
            oclientinfo.oErrors.bAdd(strError)
            Return False
        End If

        Try
            ' *****************************************************
            ' Dispositionseintrag löschen
            ' *****************************************************
            strPlanningWhere = "MainPosID=" & lPPSOrderID & " and PlanningType=6 and IsConfirmed=" & glCInt(bIsConfirmed)
            ' Filtering on MainPosID removes the order's own row (OrderPosID 0) together with
            ' every position row written under this order for the same confirmed flag, since both
            ' change methods store the order ID in MainPosID.
            glDBDelete(oclientinfo, "tdProductPlanning", strPlanningWhere)
            Return True

        Catch e As Exception
            strError = gsTranslate(oclientinfo, "Der Dispositionseintrag kann nicht gelöscht werden:") & e.Message
            oclientinfo.oErrors.bAdd(strError)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Gets the next free date forward from next possibility of completion
    ''' </summary>
    ''' <param name="oClientInfo">client sessioninfo</param>
    ''' <param name="oPPSOrder">PPSOrder where the deliverydate has to be set</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function gbOrderSetState1DeliveryDate(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal oPPSOrder As PPSOrder) As Boolean


        ' Number of days taken from the product's ProcurementTime; it stays 0 unless rule 1
        ' applies, and glGetDBValue gives 0 when the product has no row.
        Dim lDelay As Integer
        Dim nPropID As Integer
        lDelay = 0

        ' This setting chooses how a default delivery date is worked out: 0 and any value other
        ' than 1 fall back to today, 1 also enforces the product's procurement time.
        nPropID = PPSOrderFunctions.glGetPPSProperty(oClientInfo, "DefaultPlanningNotConfirmed")

        'set the deliverydate to the next possible date
        oPPSOrder.oMember.Prop("DeliveryDate") = oPPSOrder.oMember.dtProp("NextEnddate", Date.MinValue)

        'default delivery date = today / or next possible date + delay
        Select Case nPropID
            ' The delivery date has already been replaced by NextEnddate above, so a value set
            ' earlier on the order is never kept; only an empty NextEnddate leads to today.
            Case 0
                'Delayed production order / Default Deillerydate = Today
                If oPPSOrder.oMember.dtProp("DeliveryDate", Date.MinValue) = Date.MinValue Then
                    oPPSOrder.oMember.Prop("DeliveryDate") = Date.Today
                End If
            Case 1
                'Delayed production order / Default Deillerydate = next possible date + delay
                lDelay = glGetDBValue(oClientInfo, "ProcurementTime", "tdProducts", "ProductID=" & oPPSOrder.oMember.lProp("ProductID", 0), 0, Data.PublicEnums.wfEnumDataSources.dbdata)
                ' An empty date is first set to today so that the comparison below works on a real
                ' date and not on Date.MinValue.
                If oPPSOrder.oMember.dtProp("DeliveryDate", Date.MinValue) = Date.MinValue Then
                    oPPSOrder.oMember.Prop("DeliveryDate") = Date.Today
                End If
                ' The later of the two dates wins: with ProcurementTime 5, a NextEnddate of today
                ' + 2 is moved to today + 5, while today + 10 is left as it is.
                If Date.Today.AddDays(lDelay) > oPPSOrder.oMember.dtProp("DeliveryDate", Date.MinValue) Then
                    oPPSOrder.oMember.Prop("DeliveryDate") = Date.Today.AddDays(lDelay)
                End If

            ' Every value of the setting other than 0 and 1 is handled as rule 0, with today as
            ' the only fallback and no procurement delay.
            Case Else
                If oPPSOrder.oMember.dtProp("DeliveryDate", Date.MinValue) = Date.MinValue Then
                    oPPSOrder.oMember.Prop("DeliveryDate") = Date.Today
                End If
        End Select

        ' No path can fail, so the result is always True; the date is only changed on oPPSOrder in
        ' memory and nothing is written to the database here.
        Return True
    End Function


End Class
