''' <summary>
''' Maintains a release check for each user in three temporary tables, all keyed by the current
''' user's initials. The tables hold the selected quantity for each production order, the component
''' product quantities those selections need, and a result for each product that is compared against
''' stock. gbChangeOrderQuantity stores a new selected quantity for an order and books only the
''' difference onto the order's product positions. It then recurses into kept-together sub-orders as
''' minimum quantities. gbSetProofValue rebuilds the result table by summing the order products for
''' each product and variant and storing the stock figure for each. gbClearEntries empties all three
''' tables for the user, so a new check starts from nothing.
''' </summary>
Public Class PPSOrderReleaseCheckFunctions

    ''' <summary>
    ''' Deletes only the current user's rows, so other users' checks in the same tables are left in
    ''' place. If a delete throws, it records a translated message in oClientInfo.oErrors and
    ''' returns False.
    ''' </summary>
    Public Shared Function gbClearEntries(ByVal oClientInfo As Sys.Data.ClientInfo) As Boolean

        Try

            '## Löschen der bisherigen Einträge
            Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tsTempPPSReleaseCheckOrders", "UserInitials=" & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser))
            Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tsTempPPSReleaseCheckOrderProducts", "UserInitials=" & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser))
            Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tsTempPPSReleaseCheckResult", "UserInitials=" & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser))

            Return True
        Catch ex As Exception
            oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Beim Löschen der Einträge der Freigabeprüfung ist ein Fehler aufgetreten:") & ex.Message)
            gbClearEntries = False
        End Try

    End Function

    ''' <summary>
    ''' Treats cChangeQuantity as an ordinary selection, not as a minimum quantity passed down from
    ''' a parent order.
    ''' </summary>
    Public Shared Function gbChangeOrderQuantity(ByVal oClientInfo As Sys.Data.ClientInfo,
                                                 ByVal lPPSOrderID As Integer,
                                                 ByVal cChangeQuantity As Decimal) As Boolean

        Return gbChangeOrderQuantity(oClientInfo,
                                     lPPSOrderID,
                                     cChangeQuantity, False)

    End Function

    ''' <summary>
    ''' cChangeQuantity is the new total selected quantity for the order, not an increment.
    ''' QuantitySelected is overwritten with it, and cQuantity becomes the difference that still has
    ''' to be booked onto the components. With bIsMinQuantity, which the method passes to itself
    ''' when it recurses into sub-orders, the value is also added to QuantitySelectedMin. Errors
    ''' inside recursive calls end up in oErrors, but their return value is not checked here.
    ''' </summary>
    Public Shared Function gbChangeOrderQuantity(ByVal oClientInfo As Sys.Data.ClientInfo,
                                                 ByVal lPPSOrderID As Integer,
                                                 ByVal cChangeQuantity As Decimal,
                                                 ByVal bIsMinQuantity As Boolean) As Boolean

        Try
            Dim cQuantity As Decimal
            Dim sWhere As String
            Dim rs As Sys.Data.Recordset
            Dim sSQL As String
            Dim sFields As String

            ' Reads the user's existing row for this order, if there is one, so the change can be
            ' measured against what was booked before.
            rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo,
                                                        "QuantitySelected,QuantitySelectedMin",
                                                        "tsTempPPSReleaseCheckOrders",
                                                        "PPSOrderID=" & lPPSOrderID & " and UserInitials = " & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser),
                                                        "", "",
                                                        Sys.Data.PublicEnums.wfEnumDataSources.System_DB)

            If Not rs.EOF Then
                ' Minimum quantity from a parent order: the row's minimum grows by
                ' cChangeQuantity, and only the part of the new minimum above the quantity already
                ' selected is booked. For example, with Selected 5, Min 4 and a change of 3, 5 is
                ' not above 7, so cQuantity = 4 + 3 - 5 = 2; with Selected 10 the result is 0.
                If bIsMinQuantity Then
                    sFields = " ,QuantitySelectedMin=QuantitySelectedMin+" & Sys.Tools.DataTypeFunctions.Str(cChangeQuantity)
                    If rs.Item("QuantitySelected").cValue > rs.Item("QuantitySelectedMin").cValue + cChangeQuantity Then
                        cQuantity = 0
                    Else
                        cQuantity = rs.Item("QuantitySelectedMin").cValue + cChangeQuantity - rs.Item("QuantitySelected").cValue
                    End If
                Else
                    sFields = ""
                    ' Ordinary selection: the delta is measured from the larger of the current
                    ' minimum and the new quantity. For example, Selected 5, Min 0 and new 8 give
                    ' a delta of 3, while Selected 5, Min 9 and new 8 give 4. A new quantity below
                    ' the old selection gives a negative delta, which lowers the component
                    ' quantities below.
                    If rs.Item("QuantitySelectedMin").cValue > cChangeQuantity Then
                        cQuantity = rs.Item("QuantitySelectedMin").cValue - rs.Item("QuantitySelected").cValue
                    Else
                        cQuantity = cChangeQuantity - rs.Item("QuantitySelected").cValue
                    End If
                End If
                ' QuantitySelected is set to cChangeQuantity itself in both cases. In the minimum
                ' case, sFields also adds the increment to QuantitySelectedMin in the same
                ' statement.
                Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tsTempPPSReleaseCheckOrders", "QuantitySelected=" & Sys.Tools.DataTypeFunctions.Str(cChangeQuantity) & sFields, "PPSOrderID=" & lPPSOrderID & " and UserInitials = " & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser))
            Else
                ' First booking for this order: the full quantity is the delta.
                ' QuantitySelectedMin starts at the quantity for a minimum booking, or at 0
                ' otherwise.
                cQuantity = cChangeQuantity
                sSQL = "INSERT tsTempPPSReleaseCheckOrders(PPSOrderID,QuantitySelected,UserInitials,QuantitySelectedMin) VALUES($1$,$2$,$3$,$4$)"
                sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$1$", lPPSOrderID, True)
                sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$2$", Sys.Tools.DataTypeFunctions.Str(cChangeQuantity), True)
                sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$3$", Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), True)
                If bIsMinQuantity Then
                    sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$4$", Sys.Tools.DataTypeFunctions.Str(cChangeQuantity), True)
                Else
                    sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$4$", 0, True)
                End If
                Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQL)
            End If
            ' With a zero delta, neither the component products nor the sub-orders change, so the
            ' method stops here and reports success.
            If cQuantity = 0 Then
                gbChangeOrderQuantity = True '## Mengenrichtung vertauscht; aktuell nichts zu buchen
                Exit Function
            End If

            'PPSOrderProducts
            sWhere = "tdPPSOrderPositions.PPSOrderID=" & lPPSOrderID
            ' Positions with ComponentPosTypeID 2 supply, through ReferenceKeyID and
            ' ReferenceKeyVariantID, the product and variant to collect.
            sWhere = Sys.Data.DataTools.gsClauseAnd(sWhere, "tdPPSOrderPositions.ComponentPosTypeID=2")
            rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo,
                                                        "*",
                                                        "tdPPSOrderPositions",
                                                        sWhere,
                                                        "", "",
                                                        Sys.Data.PublicEnums.wfEnumDataSources.System_DB)
            While Not rs.EOF
                ' Each product row is keyed by order, product, variant and user, so two positions
                ' with the same product and variant add into one row.
                sWhere = "PPSOrderID=" & lPPSOrderID & " and ProductID = " & rs.Item("ReferenceKeyID").lValue & " and VariantID = " & rs.Item("ReferenceKeyVariantID").lValue & " and UserInitials = " & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)
                If Sys.Data.DataMethods.gbDBExists(oClientInfo, "PPSOrderID", "tsTempPPSReleaseCheckOrderProducts", sWhere, Sys.Data.PublicEnums.wfEnumDataSources.System_DB) Then
                    ' Adds the delta times BaseComponentQuantity. For example, a delta of 3 with
                    ' BaseComponentQuantity 2 adds 6; a negative delta subtracts.
                    Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tsTempPPSReleaseCheckOrderProducts", "Quantity=Quantity+" & Sys.Tools.DataTypeFunctions.Str(cQuantity * rs.Item("BaseComponentQuantity").cValue), sWhere)
                Else
                    sSQL = "INSERT tsTempPPSReleaseCheckOrderProducts(PPSOrderID,ProductID,VariantID,Quantity,UserInitials) " & _
                            " VALUES($1$,$2$,$3$,$4$,$5$)"
                    sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$1$", lPPSOrderID, True)
                    sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$2$", rs.Item("ReferenceKeyID").lValue, True)
                    sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$3$", rs.Item("ReferenceKeyVariantID").lValue, True)
                    sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$4$", Sys.Tools.DataTypeFunctions.Str(cQuantity * rs.Item("BaseComponentQuantity").cValue), True)
                    sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$5$", Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), True)
                    Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQL)
                End If

                ' Removes the row once its running quantity is exactly 0, so deselected products
                ' drop out of the check. A row that goes below 0 is kept.
                sWhere = sWhere & " and Quantity = 0"
                Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tsTempPPSReleaseCheckOrderProducts", sWhere)

                rs.MoveNext()
            End While

            'SubOrders
            Dim cQuantitySubOrder As Decimal

            ' The sub-orders followed are positions of type 1 with KeepTogether=-1 and a non-zero
            ' PPSSubOrderID. The inner join to tdPPSOrders skips positions whose sub-order has no
            ' order row.
            sWhere = "tdPPSOrderPositions.PPSOrderID=" & lPPSOrderID
            sWhere = Sys.Data.DataTools.gsClauseAnd(sWhere, "tdPPSOrderPositions.ComponentPosTypeID=1")
            sWhere = Sys.Data.DataTools.gsClauseAnd(sWhere, "tdPPSOrderPositions.KeepTogether=-1")
            sWhere = Sys.Data.DataTools.gsClauseAnd(sWhere, "tdPPSOrderPositions.PPSSubOrderID<>0")
            rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo,
                                                        "tdPPSOrderPositions.PPSSubOrderID, tdPPSOrderPosStates.State3 as PosState3, tdPPSOrderStates.State3 as OrderState3 ,tdPPSOrderPositions.BaseComponentQuantity",
                                                        "tdPPSOrderPositions left join tdPPSOrderPosStates on tdPPSOrderPosStates.PPSOrderPosID = tdPPSOrderPositions.PPSOrderPosID inner join tdPPSOrders on tdPPSOrders.PPSOrderID = tdPPSOrderPositions.PPSSubOrderID left join tdPPSOrderStates on tdPPSOrderStates.PPSOrderID = tdPPSOrderPositions.PPSSubOrderID",
                                                        sWhere,
                                                        "", "",
                                                        Sys.Data.PublicEnums.wfEnumDataSources.System_DB)
            While Not rs.EOF
                ' The sub-order's share of the delta, scaled by the position's
                ' BaseComponentQuantity.
                cQuantitySubOrder = cQuantity * rs.Item("BaseComponentQuantity").cValue

                ' When the position's State3 differs from the sub-order's own State3, the share is
                ' corrected by that difference plus the part of the new quantity that was not
                ' booked as delta. For example, with delta 3, new quantity 8, base 2, PosState3 4
                ' and OrderState3 10: 6 - 10 + 4 + (8 - 3) * 2 = 10. A negative result is clamped
                ' to 0.
                If rs.Item("PosState3").cValue <> rs.Item("OrderState3").cValue Then
                    cQuantitySubOrder = cQuantitySubOrder - rs.Item("OrderState3").cValue + rs.Item("PosState3").cValue + (cChangeQuantity - cQuantity) * rs.Item("BaseComponentQuantity").cValue
                    If cQuantitySubOrder < 0 Then cQuantitySubOrder = 0 '## Überproportional geliefert, Pos voll ausgeliefert auf Anteilsmenge gebucht
                End If

                ' Recurses as a minimum booking, so the sub-order's own products and its
                ' kept-together sub-orders are updated the same way. The depth of the recursion
                ' follows the chain of sub-orders.
                gbChangeOrderQuantity(oClientInfo,
                                      rs.Item("PPSSubOrderID").lValue,
                                      cQuantitySubOrder, True)

                rs.MoveNext()
            End While

            gbChangeOrderQuantity = True

        Catch ex As Exception
            oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Beim Ändern der Einträge der Freigabeprüfung ist ein Fehler aufgetreten:") & ex.Message)
            gbChangeOrderQuantity = False
        End Try

    End Function

    ''' <summary>
    ''' Works on the product rows that gbChangeOrderQuantity filled for the current user. Rebuilds
    ''' the result table from scratch: the product quantities of all the user's orders are summed
    ''' for each product and variant. Each sum then gets the stock from gcGetProductStock, for the
    ''' given proof type and date, stored in QuantityChecked. There is no error handler, so
    ''' exceptions reach the caller instead of producing False.
    ''' </summary>
    Public Shared Function gbSetProofValue(ByVal oClientInfo As Sys.Data.ClientInfo,
                                           ByVal lStockProofType As Integer,
                                           ByVal dtStockProofDate As Date) As Boolean

        Dim rs As Sys.Data.Recordset
        Dim cQuantityStock As Decimal
        Dim sWhere As String
        Dim sSQL As String

        '## Löschen der bisherigen Einträge
        Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tsTempPPSReleaseCheckResult", "UserInitials=" & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser))

        rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo,
                                                    "*",
                                                    "tsTempPPSReleaseCheckOrderProducts",
                                                    "UserInitials=" & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), "", "",
                                                    Sys.Data.PublicEnums.wfEnumDataSources.System_DB)
        While Not rs.EOF
            sWhere = "ProductID =" & rs.Item("ProductID").lValue & " and VariantID =" & rs.Item("VariantID").lValue & " and UserInitials =" & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)
            ' The same product and variant from several orders is merged. For example, 6 from one
            ' order and 4 from another give one row with Quantity 10.
            If Sys.Data.DataMethods.gbDBExists(oClientInfo, "ProductID", "tsTempPPSReleaseCheckResult", sWhere, Sys.Data.PublicEnums.wfEnumDataSources.System_DB) Then
                Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tsTempPPSReleaseCheckResult", "Quantity=Quantity+" & Sys.Tools.DataTypeFunctions.Str(rs.Item("Quantity").cValue), sWhere)

            Else
                sSQL = "INSERT tsTempPPSReleaseCheckResult(ProductID,VariantID,Quantity,UserInitials) " & _
                        " VALUES($1$,$2$,$3$,$4$)"
                sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$1$", rs.Item("ProductID").lValue, True)
                sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$2$", rs.Item("VariantID").lValue, True)
                sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$3$", Sys.Tools.DataTypeFunctions.Str(rs.Item("Quantity").cValue), True)
                sSQL = Sys.Tools.StringFunctions.Replace(sSQL, "$4$", Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), True)
                Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQL)
            End If
            rs.MoveNext()
        End While

        rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo,
                                                    "*",
                                                    "tsTempPPSReleaseCheckResult",
                                                    "UserInitials=" & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser),
                                                    "", "",
                                                    Sys.Data.PublicEnums.wfEnumDataSources.System_DB)
        While Not rs.EOF
            ' Stock is looked up once for each distinct product and variant, after all the sums
            ' are complete.
            cQuantityStock = BusinessTasks.Manufacturing.Components.Functions.gcGetProductStock(oClientInfo, rs.Item("ProductID").lValue, rs.Item("VariantID").lValue, dtStockProofDate, lStockProofType)
            Sys.Data.DataMethods2.glDBUpdate(oClientInfo,
                                            "tsTempPPSReleaseCheckResult",
                                            "QuantityChecked=" & Sys.Tools.DataTypeFunctions.Str(cQuantityStock),
                                            "ProductID=" & rs.Item("ProductID").lValue & " AND VariantID=" & rs.Item("VariantID").lValue & " and UserInitials=" & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser))
            rs.MoveNext()
        End While

        Return True
    End Function

End Class
