' Computes figures for combination products (bundles) from the component rows in
' tdProductCombinations. These are how many bundles current stock allows, how many remain after
' planned quantities in a day window are deducted, and a total price from one price list. Each
' public function reads the components of one main product and walks them, recursing into any
' component that is itself a combination, so nested bundles resolve depth first. The stock-based
' functions take the minimum over components of Fix(component amount / needed quantity), while the
' price function sums unit price times quantity. Only the availability path calls the private
' planning helper, once per plain component.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.Recordset
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Files
Imports dorrador.Sys.Eval
Imports dorrador.Sys.Main
Imports dorrador.Sys.Permissions


Imports dorrador.Sys.Files.ObjectTable

''' <summary>
''' Holds only shared functions and no fields, so every call works purely from the ClientInfo and
''' IDs passed in.
''' </summary>
Public Class ProductCombination

#Region " Lagerbestand "

    ''' <summary>
    ''' Returns how many complete bundles current stock allows, or 0 for an ID of 0 or when no
    ''' component row qualifies. Example: component A has stock 10 and needs quantity 3, and B has
    ''' stock 7 and needs quantity 2; Fix gives 3 and 3, so the result is 3.
    ''' </summary>
    Public Shared Function glProductCombinationStock(ByVal oClientInfo As ClientInfo, _
                                               ByVal lMainProductID As Int32, _
                                               Optional ByVal lVariantID As Int32 = 0) As Int32
        Dim lStock As Int32
        Dim lStock2 As Int32

        Dim oRs As Recordset

        Const csSQL1 As String = "SELECT SubProductID," & _
                                 "tdProductStockInfo.Stock," & _
                                 "Quantity," & _
                                 "IsCombination," & _
                                 "tdProductCombinations.VariantID " & _
                                 "FROM tdProducts " & _
                                 " INNER JOIN tdProductCombinations ON tdProductCombinations.SubProductID=tdProducts.ProductID " & _
                                 " INNER JOIN tdProductTypes ON ProductType=ProductTypeID " & _
                                 " LEFT join tdProductStockInfo on tdProductStockInfo.ProductID = tdProducts.ProductID and tdProductCombinations.VariantID = tdProductStockInfo.VariantID " & _
                                 "WHERE MainProductID="
        ' The WHERE clause tests tdProductStockInfo.DivisionNr, so a component with no matching
        ' stock row drops out instead of counting as zero stock. A DivisionDependency of 0 reads
        ' division 0 stock, and -1 reads division 1.
        Const csSQL2 As String = " AND ((DivisionDependency = 0 and tdProductStockInfo.DivisionNr = 0) or (DivisionDependency = -1 and tdProductStockInfo.DivisionNr = 1)) " & _
        "ORDER BY Quantity"

        If lMainProductID = 0 Then Return 0
        oRs = grsGetDBRecordsetDirect(oClientInfo, csSQL1 & lMainProductID & csSQL2)
        ' Rows come sorted by Quantity, so all zero or negative quantities come first. Skipping
        ' them here leaves only positive quantities, so no division below is by zero and the seed
        ' is a real component limit.
        Do While Not oRs.EOF AndAlso oRs.Fields("Quantity").cValue <= 0
            oRs.MoveNext()
        Loop
        If Not oRs.EOF Then
            ' The first row with a positive quantity seeds the minimum. A row whose sub-product is the bundle itself is
            ' read as plain stock, so a direct self-reference does not recurse.
            If oRs.Fields("IsCombination").lValue = -1 And lMainProductID <> oRs.Fields("SubProductID").lValue Then

                ' A nested bundle contributes how many of itself can be built, divided by how many
                ' go into this bundle. For example, 9 sub-bundles at quantity 4 give Fix(2.25) =
                ' 2.
                lStock = Fix(ProductCombination.glProductCombinationStock(oClientInfo, oRs.Fields("SubProductID").lValue, oRs.Fields("VariantID").lValue) / oRs.Fields("Quantity").cValue)
            Else
                lStock = Fix(oRs.Fields("Stock").cValue / oRs.Fields("Quantity").cValue)
            End If
        End If
        ' The loop restarts at the seed row, which only compares it with itself, then lowers
        ' lStock to the smallest per-component count. Fix truncates toward zero, so stock -5 at
        ' quantity 2 gives -2 and the result can drop below zero.
        Do While Not oRs.EOF
            If oRs.Fields("Quantity").cValue > 0 Then
                If oRs.Fields("IsCombination").lValue = -1 And lMainProductID <> oRs.Fields("SubProductID").lValue Then
                    lStock2 = Fix(ProductCombination.glProductCombinationStock(oClientInfo, oRs.Fields("SubProductID").lValue, oRs.Fields("VariantID").lValue) / oRs.Fields("Quantity").cValue)
                Else
                    lStock2 = Fix(oRs.Fields("Stock").cValue / oRs.Fields("Quantity").cValue)
                End If
            End If
            If lStock2 < lStock Then lStock = lStock2
            oRs.MoveNext()
        Loop
        oRs.Close()
        Return lStock


    End Function

    ''' <summary>
    ''' Follows the same walk as glProductCombinationStock, but each plain component's stock first
    ''' has its planned quantity deducted. sDaysIn and sDaysOut pass unchanged into nested bundles.
    ''' Example: stock 20, planned 6 and quantity 5 give Fix(14 / 5) = 2.
    ''' </summary>
    Public Shared Function glProductCombinationAvailable(ByVal oClientInfo As ClientInfo, _
                                                         ByVal lMainProductID As Int32, _
                                                         ByVal sDaysIn As String, _
                                                         ByVal sDaysOut As String, _
                                               Optional ByVal lVariantID As Int32 = 0) As Int32
        Dim lStock As Int32
        Dim lStock2 As Int32

        Dim oRs As Recordset
        Dim cAnzahlVerplant As Decimal

        Const csSQL1 As String = "SELECT SubProductID," & _
                                 "tdProductStockInfo.Stock," & _
                                 "Quantity," & _
                                 "IsCombination," & _
                                 "tdProductCombinations.VariantID " & _
                                 "FROM tdProducts " & _
                                 " INNER JOIN tdProductCombinations ON tdProductCombinations.SubProductID=tdProducts.ProductID " & _
                                 " INNER JOIN tdProductTypes ON ProductType=ProductTypeID " & _
                                 " LEFT join tdProductStockInfo on tdProductStockInfo.ProductID = tdProducts.ProductID and tdProductCombinations.VariantID = tdProductStockInfo.VariantID " & _
                                 "WHERE MainProductID="

        Const csSQL2 As String = " AND ((DivisionDependency = 0 and tdProductStockInfo.DivisionNr = 0) or (DivisionDependency = -1 and tdProductStockInfo.DivisionNr = 1)) " & _
                                "ORDER BY Quantity"

        If lMainProductID = 0 Then Return 0
        oRs = grsGetDBRecordsetDirect(oClientInfo, csSQL1 & lMainProductID & csSQL2)
        Do While Not oRs.EOF AndAlso oRs.Fields("Quantity").cValue <= 0
            oRs.MoveNext()
        Loop
        If Not oRs.EOF Then
            If oRs.Fields("IsCombination").lValue = -1 And lMainProductID <> oRs.Fields("SubProductID").lValue Then
                lStock = CInt(Fix(ProductCombination.glProductCombinationAvailable(oClientInfo, _
                                                               oRs.Fields("SubProductID").lValue, _
                                                               sDaysIn, _
                                                               sDaysOut, _
                                                               oRs.Fields("VariantID").lValue) / oRs.Fields("Quantity").cValue))
            Else
                ' Planning is looked up for the component's own product and variant; when both day
                ' windows are empty the helper yields 0 and the plain stock is used.
                cAnzahlVerplant = oRs.Fields("Stock").cValue
                cAnzahlVerplant -= ProductCombination.mcProductCombinationPlanning(oClientInfo, oRs.Fields("SubProductID").lValue, sDaysIn, sDaysOut, oRs.Fields("VariantID").lValue)
                lStock = CInt(Fix(cAnzahlVerplant / oRs.Fields("Quantity").cValue))
            End If
        End If
        Do While Not oRs.EOF
            If oRs.Fields("Quantity").cValue > 0 Then
                If oRs.Fields("IsCombination").lValue = -1 And lMainProductID <> oRs.Fields("SubProductID").lValue Then
                    lStock2 = CInt(Fix(ProductCombination.glProductCombinationAvailable(oClientInfo, _
                                                                    oRs.Fields("SubProductID").lValue, _
                                                                    sDaysIn, _
                                                                    sDaysOut, oRs.Fields("VariantID").lValue) / oRs.Fields("Quantity").cValue))
                Else
                    cAnzahlVerplant = oRs.Fields("Stock").cValue
                    cAnzahlVerplant -= ProductCombination.mcProductCombinationPlanning(oClientInfo, oRs.Fields("SubProductID").lValue, sDaysIn, sDaysOut, oRs.Fields("VariantID").lValue)
                    lStock2 = CInt(Fix(cAnzahlVerplant / oRs.Fields("Quantity").cValue))
                End If
            End If
            If lStock2 < lStock Then lStock = lStock2
            oRs.MoveNext()
        Loop
        oRs.Close()
        Return lStock

    End Function


#End Region

#Region " Planung "

    ''' <summary>
    ''' Sums Quantity in tdProductPlanning for one product, and for one variant when lVariantID is
    ''' not 0, over the entries the two windows select. For each window, an empty string adds
    ''' nothing and "*" takes every entry of that planning type. Any other value is read by CDbl as
    ''' a day count. Type 1 (incoming) and type 0 (outgoing) parts are joined with OR, so both feed
    ''' the one sum.
    ''' </summary>
    Private Shared Function mcProductCombinationPlanning(ByVal oClientInfo As ClientInfo, _
                                                         ByVal lMainProductID As Int32, _
                                                         ByVal sDaysIn As String, _
                                                         ByVal sDaysOut As String, _
                                                   Optional ByVal lVariantID As Int32 = 0) As Decimal

        Dim sWhere As String = ""
        'Was verplant wird

        'Verplanter Zugang (DaysIn)
        Select Case sDaysIn
            Case ""
            Case "*"
                sWhere = "(planningtype=1)"
            Case Else
                sWhere = "(planningtype=1"
                ' With sDaysIn "7" this adds planningtype=1 and DeliveryDate before the date seven
                ' days from today, as formatted by gsDate2Sql. A non-numeric string makes CDbl
                ' throw.
                sWhere &= " and DeliveryDate < " & gsDate2Sql(DateAdd("d", CDbl(sDaysIn), Date.Today)) & ")"
        End Select

        'Verplanter Abgang (DaysOut)
        Select Case sDaysOut
            Case ""
            Case "*"
                ' The OR separator is added only when an incoming part already exists, so a lone
                ' outgoing part has no leading operator.
                sWhere &= If(sWhere = "", "", " OR ") & "(planningtype=0)"
            Case Else
                sWhere &= If(sWhere = "", "", " OR ") & "(planningtype=0"
                sWhere &= " and DeliveryDate < " & gsDate2Sql(DateAdd("d", CDbl(sDaysOut), Date.Today)) & ")"
        End Select

        'Wenn Where-Clause bereits definiert wurde, dann Planungs-Artikel noch einschränken
        If sWhere <> "" Then
            ' The OR alternatives are wrapped in parentheses before the product filter is
            ' appended. Since AND binds tighter than OR, without them only the last alternative
            ' would be limited to this product. Example result: ((planningtype=1) OR
            ' (planningtype=0)) AND (ProductID=5 AND VariantID=2).
            sWhere = "(" & sWhere & ") AND (ProductID=" & lMainProductID
            If lVariantID <> 0 Then
                sWhere &= " AND VariantID=" & lVariantID & ")"
            Else
                sWhere &= ")"
            End If

            ' When both windows are empty this line is not reached, and the function returns the
            ' Decimal default of 0.
            mcProductCombinationPlanning = gcGetDBValue(oClientInfo, "sum(Quantity)", "tdProductPlanning", sWhere, CDec("0"), PublicEnums.wfEnumDataSources.wfDataSourceDefault)
        End If

    End Function

#End Region

#Region " Preise "

    'Ermittlung des (Gesamt)preises für einen Kombinationsartikel
    Public Shared Function gcProductCombinationPrice(ByVal oClientInfo As ClientInfo, _
                                                     ByVal lMainProductID As Int32, _
                                               ByVal lPriceListID As Int32) As Decimal

        Dim cPrice As Decimal
        Dim oRs As Recordset
        ' Only base price rows (tdPriceListProducts.Quantity=0) of the chosen list are joined. A
        ' component with VariantPrices 0 uses its variant-0 price, and one with -1 uses the price
        ' of the variant named in the combination row. Components lacking such a row drop out and
        ' add nothing. The selected Quantity is the combination quantity.
        Dim sSQL As String = "SELECT SubProductID,Price,PriceUnit,IsCombination,tdProductCombinations.Quantity " & _
                             "FROM tdPriceListProducts " & _
                             " INNER JOIN tdProductCombinations ON tdProductCombinations.SubProductID=tdPriceListProducts.ProductID" & _
                             "  INNER JOIN tdProducts ON tdPriceListProducts.ProductID=tdProducts.ProductID" & _
                             "  INNER JOIN tdProductTypes ON ProductType=ProductTypeID" & _
                             " WHERE MainProductID=" & lMainProductID & _
                             "  AND PricelistID=" & lPriceListID & _
                             "  AND tdPriceListProducts.Quantity=0 " & _
                             "  AND ((tdProducts.VariantPrices=0 AND tdPriceListProducts.VariantID=0)" & _
                             "    OR (tdProducts.VariantPrices=-1 AND tdPriceListProducts.VariantID=tdProductCombinations.VariantID))"

        ' A main product ID of 0 returns 0 before any query runs, which also ends recursion on an
        ' empty sub-product reference.
        If lMainProductID = 0 Then Return 0
        cPrice = 0
        oRs = grsGetDBRecordsetDirect(oClientInfo, sSQL)
        Do While Not oRs.EOF
            If oRs.Fields("Quantity").cValue > 0 Then
                ' A nested bundle adds its own full price, resolved from the same price list,
                ' times how many go into this bundle.
                If oRs.Fields("IsCombination").lValue = -1 And lMainProductID <> oRs.Fields("SubProductID").lValue Then
                    cPrice += ProductCombination.gcProductCombinationPrice(oClientInfo, _
                                                                     oRs.Fields("SubProductID").lValue, _
                                                                     lPriceListID) * oRs.Fields("Quantity").cValue
                Else
                    ' PriceUnit is the amount the list price covers. A value of 0 is logged under
                    ' the bundle and price list IDs and the row is skipped, leaving cPrice
                    ' unchanged.
                    If oRs.Fields("PriceUnit").lValue = 0 Then
                        oClientInfo.LogSysEvent("Error_No_PriceUnit_or_PriceUnit=0_ProductID:" & lMainProductID & "-PriceListID:" & lPriceListID)
                        cPrice = cPrice
                    Else

                        ' Example: Price 12 for a PriceUnit of 10 at combination quantity 5 adds
                        ' 12 / 10 * 5 = 6.
                        cPrice += (oRs.Fields("Price").cValue / (oRs.Fields("PriceUnit").cValue)) * oRs.Fields("Quantity").cValue
                    End If

                End If
            Else
                ' Menge < 1 wird derzeit nicht berücksichtigt
            End If
            oRs.MoveNext()
        Loop
        oRs.Close()
        Return cPrice

    End Function

#End Region


End Class
