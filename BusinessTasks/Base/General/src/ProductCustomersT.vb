' Saves the links between products and customers, with each link's prices and discounts, from an
' XML payload of up to ten form rows into tdProductCustomers, tdProductCustomerPrices and
' tdProductCustomerDiscounts. The two shared functions do the same work from opposite sides. One
' fixes the product and reads a customer ID from each row; the other fixes the customer and reads
' a product ID from each row. For each row, an original ID and a current ID decide whether the
' link is deleted and re-created or updated in place. A Quantity 0 row holds the base price or
' discount, and up to eight quantity tiers come from a nested DlgParams element. All writes for
' one call run in a single transaction on oClientInfo.oDataConn, which is committed at the end or
' rolled back when any exception occurs.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.CustomAssemblies
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.Tools.DataTypeFunctions

''' <summary>
''' Holds only shared functions and no fields, so no state carries over between calls.
''' </summary>
Public Class ProductCustomersT

#Region " Product's Customers "


    ''' <summary>
    ''' Applies the customer rows in sXmlValues to product lProductID and returns the result of the
    ''' commit. It returns False without writing anything when the product ID is zero or the XML
    ''' does not parse. Exceptions are logged, rolled back and rethrown.
    ''' </summary>
    Public Shared Function gbUpdateProductCustomers(ByVal oClientInfo As Sys.Data.ClientInfo, _
                                                        ByVal lProductID As Integer, _
                                                        ByVal sXmlValues As String) As Boolean

        Dim lCustomerIndex As Integer
        Dim lPriceDiscountIndex As Integer
        Dim lCustomerID As Integer
        Dim lCustomerIDOriginal As Integer
        Dim lMAXCUSTOMERS As Integer
        Dim lMAXPRICEDISCOUNTS As Integer
        Dim oCustPrNode As Sys.Xml.XmlNode
        Dim oPriceDiscountsNode As Sys.Xml.XmlNode
        Dim oNode As Sys.Xml.XmlNode
        Dim oValuesNode As Sys.Xml.XmlNode
        Dim oDoc As Sys.Xml.XmlDocument
        Dim sCriteria As String
        Dim sFields As String
        Dim sSQL As String
        Dim sValues As String
        Try
            ' Leaves before the transaction opens, so this early exit needs no rollback, and the
            ' function returns the Boolean default, False.
            If lProductID = 0 Then Exit Function

            ' Rows are read by the suffixes _R0 to _R9 and tiers by _R0 to _R7. Any row or tier
            ' numbered above these limits is silently ignored.
            lMAXCUSTOMERS = 10
            lMAXPRICEDISCOUNTS = 8


            oDoc = New Sys.Xml.XmlDocument()
            ' A parse failure is logged with the parser's reason and returns False. The
            ' transaction has not been opened yet, so nothing needs undoing.
            If oDoc.loadXML(sXmlValues) = False Then
                oClientInfo.LogSysEvent("ProductCustomersT: error parsing Values: " & oDoc.parseError.reason)
                Exit Function
            End If

            '// use a transaction to update, failures here can corrupt
            '// the data consistency and integrity
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
            ' Every per-row field is looked up as a direct child of the root element, by its name
            ' plus the row suffix.
            oValuesNode = oDoc.documentElement

            For lCustomerIndex = 0 To lMAXCUSTOMERS - 1
                ' A missing original ID counts as 0, meaning the row had no customer before.
                ' Non-numeric text makes CInt throw, which sends control to the Catch block and
                ' rolls back everything already written in this call.
                oCustPrNode = oValuesNode.selectSingleNode("txtCustomerIDOrig_R" & lCustomerIndex)
                If oCustPrNode Is Nothing Then
                    lCustomerIDOriginal = 0
                Else
                    lCustomerIDOriginal = CInt(oCustPrNode.text)
                End If

                ' The current ID follows the same rule: a missing node gives 0, meaning the row is
                ' now empty.
                oCustPrNode = oValuesNode.selectSingleNode("txtCustomerID_R" & lCustomerIndex)
                If oCustPrNode Is Nothing Then
                    lCustomerID = 0
                Else
                    lCustomerID = CInt(oCustPrNode.text)
                End If

                ' Example: Orig_R3=12 and ID_R3=15 replace customer 12 with 15. Orig=12 with no
                ' current ID only deletes. Orig=0 with ID=15 only inserts. Equal non-zero IDs take
                ' the update branch below, and equal zeros do nothing.
                If lCustomerID <> lCustomerIDOriginal Then

                    If Not (lCustomerIDOriginal = 0) Then
                        ' Discounts and prices are removed before the link row, so no price or
                        ' discount row is left for a link that no longer exists. The delete covers
                        ' every quantity and every VariantID.
                        glDBDelete(oClientInfo, "tdProductCustomerDiscounts", "CustomerID=" & lCustomerIDOriginal & " AND ProductID=" & lProductID)
                        glDBDelete(oClientInfo, "tdProductCustomerPrices", "CustomerID=" & lCustomerIDOriginal & " AND ProductID=" & lProductID)
                        glDBDelete(oClientInfo, "tdProductCustomers", "CustomerID=" & lCustomerIDOriginal & " AND ProductID=" & lProductID)
                    End If

                    ' Insert path for a newly chosen customer. sFields and sValues start with the
                    ' key pair, and optional columns are appended to them further down.
                    If Not (lCustomerID = 0) Then
                        sFields = "CustomerID,ProductID"
                        sValues = lCustomerID & "," & lProductID
                        ' The base price (Quantity 0) is inserted here, before the link row. This
                        ' insert must run before the optional columns are appended to sFields and
                        ' sValues, because it reuses them while they hold only CustomerID and
                        ' ProductID.
                        oNode = oValuesNode.selectSingleNode("txtPrice_R" & lCustomerIndex)
                        If Not oNode Is Nothing Then
                            If IsNumeric(oNode.text) Then
                                sSQL = "INSERT INTO tdProductCustomerPrices(PriceID," & sFields & _
                                        ",Quantity,Price) VALUES (" & _
                                        glGetNextRecordID(oClientInfo, "tdProductCustomerPrices") & _
                                        "," & sValues & ","
                                ' Str always writes a period as the decimal separator and puts a
                                ' leading space before positive numbers. For example, 12.5 is
                                ' written into the SQL as " 12.5".
                                sSQL = sSQL & "0," & Str(CDbl(oNode.text)) & ")"
                                glDBExecute(oClientInfo, sSQL)
                            End If
                        End If
                        ' The base discount follows the same pattern as the base price. If the
                        ' node is missing or its text is not numeric, no Quantity 0 discount row
                        ' is created.
                        oNode = oValuesNode.selectSingleNode("txtDiscount_R" & lCustomerIndex)
                        If Not oNode Is Nothing Then
                            If IsNumeric(oNode.text) Then
                                sSQL = "INSERT INTO tdProductCustomerDiscounts(DiscountID," & sFields & _
                                        ",Quantity,Discount) VALUES (" & _
                                        glGetNextRecordID(oClientInfo, "tdProductCustomerDiscounts") & _
                                        "," & sValues & ","

                                sSQL = sSQL & "0," & Str(CDbl(oNode.text)) & ")"
                                glDBExecute(oClientInfo, sSQL)
                            End If
                        End If
                        ' From here on, a column is only added to the insert when its node exists.
                        ' A missing node leaves the column out of the statement entirely instead
                        ' of writing null.
                        oNode = oValuesNode.selectSingleNode("txtReferenceNumber_R" & lCustomerIndex)
                        If Not oNode Is Nothing Then
                            sFields = sFields & ",ReferenceNumber"
                            sValues = sValues & "," & gsStr2Sql(oNode.text)
                        End If

                        oNode = oValuesNode.selectSingleNode("cboCurrUnit_R" & lCustomerIndex)
                        If Not oNode Is Nothing Then
                            sFields = sFields & ",CurrUnit"
                            sValues = sValues & "," & gsStr2Sql(oNode.text)
                        End If

                        ' Name, price text, date and tier data sit in a second level: the
                        ' txtXmlDetailValues_Rn node must contain a DlgParams element. If either
                        ' level is missing, the link is inserted with only the row-level columns.
                        oPriceDiscountsNode = oValuesNode.selectSingleNode("txtXmlDetailValues_R" & lCustomerIndex)
                        If Not oPriceDiscountsNode Is Nothing Then
                            oPriceDiscountsNode = oPriceDiscountsNode.selectSingleNode("DlgParams")
                        End If
                        If Not oPriceDiscountsNode Is Nothing Then
                            oNode = oPriceDiscountsNode.selectSingleNode("txtName1")
                            If Not oNode Is Nothing Then
                                sFields = sFields & ",Name1"
                                sValues = sValues & "," & gsStr2Sql(oNode.text)
                            End If
                            oNode = oPriceDiscountsNode.selectSingleNode("txtName2")
                            If Not oNode Is Nothing Then
                                sFields = sFields & ",Name2"
                                sValues = sValues & "," & gsStr2Sql(oNode.text)
                            End If
                            oNode = oPriceDiscountsNode.selectSingleNode("cboPriceDecimals")
                            If Not oNode Is Nothing Then
                                sFields = sFields & ",PriceDecimals"
                                ' Val reads only the leading numeric characters. For example, "3"
                                ' gives 3 and text that does not start with a number gives 0, so
                                ' PriceDecimals never receives non-numeric SQL.
                                sValues = sValues & "," & Str(Val(oNode.text))
                            End If
                            oNode = oPriceDiscountsNode.selectSingleNode("txtPriceText")
                            If Not oNode Is Nothing Then
                                sFields = sFields & ",PriceText"
                                sValues = sValues & "," & gsStr2Sql(oNode.text)
                            End If
                            oNode = oPriceDiscountsNode.selectSingleNode("txtPriceDate")
                            If Not oNode Is Nothing Then
                                ' PriceDate is added only when gbDate accepts the text. Otherwise
                                ' the column is left out of the insert, just as if the node were
                                ' missing.
                                If gbDate(oNode.text) Then
                                    sFields = sFields & ",PriceDate"
                                    sValues = sValues & "," & gsDate2Sql(oNode.text)
                                End If
                            End If

                            oNode = oPriceDiscountsNode.selectSingleNode("txtDescriptionText")
                            If Not oNode Is Nothing Then
                                sFields = sFields & ",DescriptionText"
                                sValues = sValues & "," & gsStr2Sql(oNode.text)
                            End If

                            ' The link row is written after the base price and discount but before
                            ' the tier rows. Everything runs in one transaction, so a failure
                            ' anywhere undoes all of them together.
                            sSQL = "INSERT INTO tdProductCustomers(" & sFields & ") VALUES (" & sValues & ")"
                            glDBExecute(oClientInfo, sSQL)

                            '// update prices and discounts
                            For lPriceDiscountIndex = 0 To lMAXPRICEDISCOUNTS - 1
                                ' Tier i pairs txtPriceQuantity_Ri with txtPrice_Ri. Both must
                                ' exist and be numeric, or the tier is skipped. This branch
                                ' also requires the quantity to be above zero.
                                oNode = oPriceDiscountsNode.selectSingleNode("txtPriceQuantity_R" & lPriceDiscountIndex)
                                oCustPrNode = oPriceDiscountsNode.selectSingleNode("txtPrice_R" & lPriceDiscountIndex)
                                If Not oNode Is Nothing And Not oCustPrNode Is Nothing Then
                                    If IsNumeric(oNode.text) AndAlso IsNumeric(oCustPrNode.text) AndAlso CDbl(oNode.text) > 0 Then
                                        sSQL = "INSERT INTO tdProductCustomerPrices(PriceID,CustomerID,ProductID,Quantity,Price) VALUES( " & _
                                                glGetNextRecordID(oClientInfo, "tdProductCustomerPrices") & _
                                                "," & lCustomerID & "," & lProductID & "," & Str(CDbl(oNode.text)) & "," & Str(CDbl(oCustPrNode.text)) & ")"
                                        glDBExecute(oClientInfo, sSQL)
                                    End If
                                End If
                            Next

                            ' Unlike the price loop above, this discount loop has no
                            ' quantity-above-zero condition. Any numeric quantity, including 0,
                            ' produces a discount row.
                            For lPriceDiscountIndex = 0 To lMAXPRICEDISCOUNTS - 1
                                oNode = oPriceDiscountsNode.selectSingleNode("txtDiscountQuantity_R" & lPriceDiscountIndex)
                                oCustPrNode = oPriceDiscountsNode.selectSingleNode("txtDiscount_R" & lPriceDiscountIndex)
                                If Not oNode Is Nothing And Not oCustPrNode Is Nothing Then
                                    If IsNumeric(oNode.text) And IsNumeric(oCustPrNode.text) Then
                                        sSQL = "INSERT INTO tdProductCustomerDiscounts(DiscountID,CustomerID,ProductID,Quantity,Discount) VALUES( " & _
                                                glGetNextRecordID(oClientInfo, "tdProductCustomerDiscounts") & _
                                                "," & lCustomerID & "," & lProductID & "," & Str(CDbl(oNode.text)) & "," & Str(CDbl(oCustPrNode.text)) & ")"
                                        glDBExecute(oClientInfo, sSQL)
                                    End If
                                End If
                            Next
                        Else
                            ' Without DlgParams, only the key pair plus ReferenceNumber and
                            ' CurrUnit (when present) are inserted, and no tier rows are written.
                            sSQL = "INSERT INTO tdProductCustomers(" & sFields & ") VALUES (" & sValues & ")"
                            glDBExecute(oClientInfo, sSQL)
                        End If
                    End If
                Else

                    ' Update path: the customer is unchanged, so the link is edited in place.
                    ' sCriteria selects the single product and customer pair for every later
                    ' update and delete.
                    If Not (lCustomerID = 0) Then
                        sSQL = ""
                        sCriteria = "CustomerID=" & lCustomerID & " AND ProductID=" & lProductID
                        ' The SET list always starts with ReferenceNumber, which is why each later
                        ' column adds a leading comma. A missing reference node clears the stored
                        ' value to null.
                        oNode = oValuesNode.selectSingleNode("txtReferenceNumber_R" & lCustomerIndex)
                        If Not oNode Is Nothing Then
                            sSQL = sSQL & "ReferenceNumber=" & gsStr2Sql(oNode.text)
                        Else
                            sSQL = sSQL & "ReferenceNumber=null"
                        End If

                        ' CurrUnit is only overwritten when the node is present. It is never
                        ' cleared, unlike the other columns.
                        oNode = oValuesNode.selectSingleNode("cboCurrUnit_R" & lCustomerIndex)
                        If Not oNode Is Nothing Then
                            sSQL = sSQL & ",CurrUnit=" & gsStr2Sql(oNode.text)
                        End If
                        oPriceDiscountsNode = oValuesNode.selectSingleNode("txtXmlDetailValues_R" & lCustomerIndex)
                        If Not oPriceDiscountsNode Is Nothing Then
                            oPriceDiscountsNode = oPriceDiscountsNode.selectSingleNode("DlgParams")
                        End If
                        ' Inside DlgParams, any missing field is written as null, so a field
                        ' dropped from the form erases the stored value. This differs from the
                        ' insert path, which simply leaves out missing columns.
                        If Not oPriceDiscountsNode Is Nothing Then

                            oNode = oPriceDiscountsNode.selectSingleNode("txtName1")
                            If Not oNode Is Nothing Then
                                sSQL = sSQL & ",Name1=" & gsStr2Sql(oNode.text)
                            Else
                                sSQL = sSQL & ",Name1=null"
                            End If

                            oNode = oPriceDiscountsNode.selectSingleNode("txtName2")
                            If Not oNode Is Nothing Then
                                sSQL = sSQL & ",Name2=" & gsStr2Sql(oNode.text)
                            Else
                                sSQL = sSQL & ",Name2=null"
                            End If

                            oNode = oPriceDiscountsNode.selectSingleNode("cboPriceDecimals")
                            If Not oNode Is Nothing Then
                                sSQL = sSQL & ",PriceDecimals=" & Str(Val(oNode.text))
                            Else
                                ' A missing decimals node resets PriceDecimals to 2 instead of
                                ' null.
                                sSQL = sSQL & ",PriceDecimals=2"
                            End If
                            oNode = oPriceDiscountsNode.selectSingleNode("txtPriceText")
                            If Not oNode Is Nothing Then
                                sSQL = sSQL & ",PriceText=" & gsStr2Sql(oNode.text)
                            Else
                                sSQL = sSQL & ",PriceText=null"
                            End If
                            oNode = oPriceDiscountsNode.selectSingleNode("txtPriceDate")
                            If Not oNode Is Nothing Then
                                ' A present but unparsable date is treated the same as a missing
                                ' one and clears PriceDate.
                                If gbDate(oNode.text) Then
                                    sSQL = sSQL & ",PriceDate=" & gsDate2Sql(oNode.text)
                                Else
                                    sSQL = sSQL & ",PriceDate=null"
                                End If
                            Else
                                sSQL = sSQL & ",PriceDate=null"
                            End If

                            oNode = oPriceDiscountsNode.selectSingleNode("txtDescriptionText")
                            If Not oNode Is Nothing Then
                                sSQL = sSQL & ",DescriptionText=" & gsStr2Sql(oNode.text)
                            Else
                                sSQL = sSQL & ",DescriptionText=null"
                            End If


                            If Not (sSQL = "") Then
                                glDBUpdate(oClientInfo, "tdProductCustomers", sSQL, sCriteria)
                            End If

                            ' All tier prices for this pair are replaced. Only rows with
                            ' Quantity>0 and VariantID=0 are deleted, so the Quantity 0 base row
                            ' and any variant-specific rows survive this delete.
                            glDBDelete(oClientInfo, "tdProductCustomerPrices", sCriteria & " AND Quantity>0  AND VariantID=0")
                            For lPriceDiscountIndex = 0 To lMAXPRICEDISCOUNTS - 1
                                oNode = oPriceDiscountsNode.selectSingleNode("txtPriceQuantity_R" & lPriceDiscountIndex)
                                oCustPrNode = oPriceDiscountsNode.selectSingleNode("txtPrice_R" & lPriceDiscountIndex)
                                If Not oNode Is Nothing And Not oCustPrNode Is Nothing Then
                                    ' Example: txtPriceQuantity_R2="10" with txtPrice_R2="4.5"
                                    ' inserts a row with Quantity 10 and Price 4.5. A quantity of
                                    ' "0", or non-numeric text in either field, skips that tier.
                                    If IsNumeric(oNode.text) AndAlso IsNumeric(oCustPrNode.text) AndAlso CDbl(oNode.text) > 0 Then
                                        sSQL = "INSERT INTO tdProductCustomerPrices(PriceID,CustomerID,ProductID,Quantity,Price) VALUES( " & _
                                                glGetNextRecordID(oClientInfo, "tdProductCustomerPrices") & _
                                                "," & lCustomerID & "," & lProductID & "," & Str(CDbl(oNode.text)) & "," & Str(CDbl(oCustPrNode.text)) & ")"

                                        glDBExecute(oClientInfo, sSQL)
                                    End If
                                End If
                            Next

                            ' Tier discounts are replaced the same way. In this update path, the
                            ' loop below also requires a quantity above zero.
                            glDBDelete(oClientInfo, "tdProductCustomerDiscounts", sCriteria & " AND Quantity>0  AND VariantID=0")

                            For lPriceDiscountIndex = 0 To lMAXPRICEDISCOUNTS - 1
                                oNode = oPriceDiscountsNode.selectSingleNode("txtDiscountQuantity_R" & lPriceDiscountIndex)
                                oCustPrNode = oPriceDiscountsNode.selectSingleNode("txtDiscount_R" & lPriceDiscountIndex)
                                If Not oNode Is Nothing And Not oCustPrNode Is Nothing Then
                                    If IsNumeric(oNode.text) AndAlso IsNumeric(oCustPrNode.text) AndAlso CDbl(oNode.text) > 0 Then
                                        sSQL = "INSERT INTO tdProductCustomerDiscounts(DiscountID,CustomerID,ProductID,Quantity,Discount) VALUES( " & _
                                                glGetNextRecordID(oClientInfo, "tdProductCustomerDiscounts") & _
                                                "," & lCustomerID & "," & lProductID & "," & Str(CDbl(oNode.text)) & "," & Str(CDbl(oCustPrNode.text)) & ")"

                                        glDBExecute(oClientInfo, sSQL)
                                    End If
                                End If
                            Next
                        Else

                            ' Without DlgParams, only ReferenceNumber and CurrUnit are updated.
                            ' Existing name, date and tier rows are left untouched.
                            If Not (sSQL = "") Then
                                glDBUpdate(oClientInfo, "tdProductCustomers", sSQL, sCriteria)
                            End If
                        End If


                        ' Upserts the base price row (Quantity 0, VariantID 0). If the row exists
                        ' it is updated, otherwise it is inserted. If the node is present but not
                        ' numeric, nothing changes.
                        oNode = oValuesNode.selectSingleNode("txtPrice_R" & lCustomerIndex)
                        If Not oNode Is Nothing Then
                            If IsNumeric(oNode.text) Then
                                If Not (gbDBExists(oClientInfo, "Price", "tdProductCustomerPrices", _
                                    sCriteria & " AND Quantity=0  AND VariantID=0", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceMain)) Then
                                    sSQL = "INSERT INTO tdProductCustomerPrices(PriceID,CustomerID,ProductID,Quantity,Price) VALUES( " & _
                                            glGetNextRecordID(oClientInfo, "tdProductCustomerPrices") & _
                                            "," & lCustomerID & "," & lProductID & ",0," & Str(CDbl(oNode.text)) & ")"
                                    glDBExecute(oClientInfo, sSQL)
                                Else
                                    glDBUpdate(oClientInfo, "tdProductCustomerPrices", "Price=" & _
                                                Str(CDbl(oNode.text)), sCriteria & " AND Quantity=0 AND VariantID=0")
                                End If
                            End If
                        Else
                            ' A missing base price node deletes the stored base price. An empty
                            ' price field therefore removes the base price, while non-numeric text
                            ' keeps it.
                            glDBDelete(oClientInfo, "tdProductCustomerPrices", sCriteria & " AND Quantity=0 AND VariantID=0")
                        End If

                        ' The base discount follows the same three cases as the base price:
                        ' numeric text upserts the row, non-numeric text leaves it alone, and a
                        ' missing node deletes it.
                        oNode = oValuesNode.selectSingleNode("txtDiscount_R" & lCustomerIndex)
                        If Not oNode Is Nothing Then
                            If IsNumeric(oNode.text) Then
                                If Not (gbDBExists(oClientInfo, "Discount", "tdProductCustomerDiscounts", _
                                    sCriteria & " AND Quantity=0 AND VariantID=0", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceMain)) Then

                                    sSQL = "INSERT INTO tdProductCustomerDiscounts(DiscountID,CustomerID,ProductID,Quantity,Discount) VALUES( " & _
                                            glGetNextRecordID(oClientInfo, "tdProductCustomerDiscounts") & _
                                            "," & lCustomerID & "," & lProductID & ",0," & Str(CDbl(oNode.text)) & ")"
                                    glDBExecute(oClientInfo, sSQL)
                                Else
                                    glDBUpdate(oClientInfo, "tdProductCustomerDiscounts", "Discount=" & _
                                                Str(CDbl(oNode.text)), sCriteria & " AND Quantity=0 AND VariantID=0")
                                End If
                            End If
                        Else
                            glDBDelete(oClientInfo, "tdProductCustomerDiscounts", sCriteria & " AND Quantity=0 AND VariantID=0")
                        End If
                    End If

                End If

            Next

            ' The function returns whatever the commit reports. It returns False only through a
            ' failed commit or one of the early exits above.
            gbUpdateProductCustomers = oClientInfo.oDataConn.gbCommitTrans(oClientInfo)

        Catch ex As Exception
            ' Any failure from parsing IDs, building SQL or running a statement is logged and the
            ' whole call is rolled back. The exception is then rethrown to the caller.
            oClientInfo.LogSysEvent("Error in gbUpdateProductCustomers: " & ex.Message)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Mirror of gbUpdateProductCustomers with the roles swapped. The customer is fixed, and each
    ''' row names a product through txtProductIDOrig_Rn and txtProductID_Rn. The same tables, field
    ''' names, defaults and transaction rules apply.
    ''' </summary>
    Public Shared Function gbUpdateCustomerProducts(ByVal oClientInfo As Sys.Data.ClientInfo, _
                                                        ByVal lCustomerID As Integer, _
                                                        ByVal sXmlValues As String) As Boolean

        Dim lProductIndex As Integer
        Dim lPriceDiscountIndex As Integer
        Dim lProductID As Integer
        Dim lProductIDOriginal As Integer
        Dim lMAXPRODUCTS As Integer
        Dim lMAXPRICEDISCOUNTS As Integer
        Dim oProductNode As Sys.Xml.XmlNode
        Dim oPriceDiscountsNode As Sys.Xml.XmlNode
        Dim oNode As Sys.Xml.XmlNode
        Dim oValuesNode As Sys.Xml.XmlNode
        Dim oDoc As Sys.Xml.XmlDocument
        Dim sCriteria As String
        Dim sFields As String
        Dim sSQL As String
        Dim sValues As String
        Try
            ' A zero customer ID returns False before the XML is parsed or any transaction is
            ' opened.
            If lCustomerID = 0 Then Exit Function

            lMAXPRODUCTS = 10
            lMAXPRICEDISCOUNTS = 8


            oDoc = New Sys.Xml.XmlDocument()
            If oDoc.loadXML(sXmlValues) = False Then
                ' A parse failure is logged and returns False before the transaction opens, so
                ' there is nothing to roll back.
                oClientInfo.LogSysEvent("CustomProductsT: error parsing Values: " & oDoc.parseError.reason)
                Exit Function
            End If

            '// use a transaction to update, failures here can corrupt
            '// the data consistency and integrity
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
            oValuesNode = oDoc.documentElement

            ' Same limits as the product side: ten rows and eight tiers, with any higher suffixes
            ' ignored.
            For lProductIndex = 0 To lMAXPRODUCTS - 1
                oProductNode = oValuesNode.selectSingleNode("txtProductIDOrig_R" & lProductIndex)
                If oProductNode Is Nothing Then
                    lProductIDOriginal = 0
                Else
                    ' A non-numeric original product ID throws here and rolls back any rows
                    ' already processed in this call.
                    lProductIDOriginal = CInt(oProductNode.text)
                End If


                oProductNode = oValuesNode.selectSingleNode("txtProductID_R" & lProductIndex)
                If oProductNode Is Nothing Then
                    lProductID = 0
                Else
                    lProductID = CInt(oProductNode.text)
                End If

                ' Example: ProductIDOrig_R0=7 and ProductID_R0=9 drop every price, discount and
                ' link row for product 7 with this customer, then create product 9's link from
                ' this row.
                If lProductID <> lProductIDOriginal Then

                    ' Child rows are deleted before the link row, as on the product side, across
                    ' every quantity and variant.
                    If Not (lProductIDOriginal = 0) Then
                        glDBDelete(oClientInfo, "tdProductCustomerDiscounts", "CustomerID=" & lCustomerID & " AND ProductID=" & lProductIDOriginal)
                        glDBDelete(oClientInfo, "tdProductCustomerPrices", "CustomerID=" & lCustomerID & " AND ProductID=" & lProductIDOriginal)
                        glDBDelete(oClientInfo, "tdProductCustomers", "CustomerID=" & lCustomerID & " AND ProductID=" & lProductIDOriginal)
                    End If
                    If Not (lProductID = 0) Then
                        sFields = "CustomerID,ProductID"
                        sValues = lCustomerID & "," & lProductID
                        ' The base price and discount are inserted first, while sFields still
                        ' holds only the key pair they reuse.
                        oNode = oValuesNode.selectSingleNode("txtPrice_R" & lProductIndex)
                        If Not oNode Is Nothing Then
                            If IsNumeric(oNode.text) Then
                                sSQL = "INSERT INTO tdProductCustomerPrices(PriceID," & sFields & _
                                        ",Quantity,Price) VALUES (" & _
                                        glGetNextRecordID(oClientInfo, "tdProductCustomerPrices") & _
                                        "," & sValues & ","
                                sSQL = sSQL & "0," & Str(CDbl(oNode.text)) & ")"
                                glDBExecute(oClientInfo, sSQL)
                            End If
                        End If
                        oNode = oValuesNode.selectSingleNode("txtDiscount_R" & lProductIndex)
                        If Not oNode Is Nothing Then
                            If IsNumeric(oNode.text) Then
                                sSQL = "INSERT INTO tdProductCustomerDiscounts(DiscountID," & sFields & _
                                        ",Quantity,Discount) VALUES (" & _
                                        glGetNextRecordID(oClientInfo, "tdProductCustomerDiscounts") & _
                                        "," & sValues & ","

                                sSQL = sSQL & "0," & Str(CDbl(oNode.text)) & ")"
                                glDBExecute(oClientInfo, sSQL)
                            End If
                        End If
                        ' Optional columns are appended only when their nodes exist. Absent ones
                        ' are left out of the insert rather than set to null.
                        oNode = oValuesNode.selectSingleNode("txtReferenceNumber_R" & lProductIndex)
                        If Not oNode Is Nothing Then
                            sFields = sFields & ",ReferenceNumber"
                            sValues = sValues & "," & gsStr2Sql(oNode.text)
                        End If

                        oNode = oValuesNode.selectSingleNode("cboCurrUnit_R" & lProductIndex)
                        If Not oNode Is Nothing Then
                            sFields = sFields & ",CurrUnit"
                            sValues = sValues & "," & gsStr2Sql(oNode.text)
                        End If

                        ' Detail fields and tiers require both the txtXmlDetailValues_Rn node and
                        ' its DlgParams child.
                        oPriceDiscountsNode = oValuesNode.selectSingleNode("txtXmlDetailValues_R" & lProductIndex)
                        If Not oPriceDiscountsNode Is Nothing Then
                            oPriceDiscountsNode = oPriceDiscountsNode.selectSingleNode("DlgParams")
                        End If
                        If Not oPriceDiscountsNode Is Nothing Then
                            oNode = oPriceDiscountsNode.selectSingleNode("txtName1")
                            If Not oNode Is Nothing Then
                                sFields = sFields & ",Name1"
                                sValues = sValues & "," & gsStr2Sql(oNode.text)
                            End If
                            oNode = oPriceDiscountsNode.selectSingleNode("txtName2")
                            If Not oNode Is Nothing Then
                                sFields = sFields & ",Name2"
                                sValues = sValues & "," & gsStr2Sql(oNode.text)
                            End If
                            oNode = oPriceDiscountsNode.selectSingleNode("cboPriceDecimals")
                            If Not oNode Is Nothing Then
                                sFields = sFields & ",PriceDecimals"
                                ' Val gives 0 for text without a leading number, so PriceDecimals
                                ' always receives a number.
                                sValues = sValues & "," & Str(Val(oNode.text))
                            End If
                            oNode = oPriceDiscountsNode.selectSingleNode("txtPriceText")
                            If Not oNode Is Nothing Then
                                sFields = sFields & ",PriceText"
                                sValues = sValues & "," & gsStr2Sql(oNode.text)
                            End If
                            oNode = oPriceDiscountsNode.selectSingleNode("txtPriceDate")
                            If Not oNode Is Nothing Then
                                If gbDate(oNode.text) Then
                                    sFields = sFields & ",PriceDate"
                                    sValues = sValues & "," & gsDate2Sql(oNode.text)
                                End If
                            End If

                            oNode = oPriceDiscountsNode.selectSingleNode("txtDescriptionText")
                            If Not oNode Is Nothing Then
                                sFields = sFields & ",DescriptionText"
                                sValues = sValues & "," & gsStr2Sql(oNode.text)
                            End If

                            ' The link row is inserted after the base price and discount rows and
                            ' before the tier rows.
                            sSQL = "INSERT INTO tdProductCustomers(" & sFields & ") VALUES (" & sValues & ")"
                            glDBExecute(oClientInfo, sSQL)

                            '// update prices and discounts
                            For lPriceDiscountIndex = 0 To lMAXPRICEDISCOUNTS - 1
                                ' Price tiers need a numeric quantity above zero and a numeric
                                ' price. For example, quantity "5" with price "3" inserts a row
                                ' with Quantity 5 and Price 3.
                                oNode = oPriceDiscountsNode.selectSingleNode("txtPriceQuantity_R" & lPriceDiscountIndex)
                                oProductNode = oPriceDiscountsNode.selectSingleNode("txtPrice_R" & lPriceDiscountIndex)
                                If Not oNode Is Nothing And Not oProductNode Is Nothing Then
                                    If IsNumeric(oNode.text) AndAlso IsNumeric(oProductNode.text) AndAlso CDbl(oNode.text) > 0 Then
                                        sSQL = "INSERT INTO tdProductCustomerPrices(PriceID,CustomerID,ProductID,Quantity,Price) VALUES( " & _
                                                glGetNextRecordID(oClientInfo, "tdProductCustomerPrices") & _
                                                "," & lCustomerID & "," & lProductID & "," & Str(CDbl(oNode.text)) & "," & Str(CDbl(oProductNode.text)) & ")"
                                        glDBExecute(oClientInfo, sSQL)
                                    End If
                                End If
                            Next

                            ' As on the product side, this insert-path discount loop accepts any
                            ' numeric quantity, including 0.
                            For lPriceDiscountIndex = 0 To lMAXPRICEDISCOUNTS - 1
                                oNode = oPriceDiscountsNode.selectSingleNode("txtDiscountQuantity_R" & lPriceDiscountIndex)
                                oProductNode = oPriceDiscountsNode.selectSingleNode("txtDiscount_R" & lPriceDiscountIndex)
                                If Not oNode Is Nothing And Not oProductNode Is Nothing Then
                                    If IsNumeric(oNode.text) And IsNumeric(oProductNode.text) Then
                                        sSQL = "INSERT INTO tdProductCustomerDiscounts(DiscountID,CustomerID,ProductID,Quantity,Discount) VALUES( " & _
                                                glGetNextRecordID(oClientInfo, "tdProductCustomerDiscounts") & _
                                                "," & lCustomerID & "," & lProductID & "," & Str(CDbl(oNode.text)) & "," & Str(CDbl(oProductNode.text)) & ")"
                                        glDBExecute(oClientInfo, sSQL)
                                    End If
                                End If
                            Next
                        Else
                            ' Without DlgParams, the link is inserted with only the key pair plus
                            ' ReferenceNumber and CurrUnit when given.
                            sSQL = "INSERT INTO tdProductCustomers(" & sFields & ") VALUES (" & sValues & ")"
                            glDBExecute(oClientInfo, sSQL)
                        End If
                    End If
                Else

                    ' Update path for an unchanged product. sCriteria pins every following
                    ' statement to this customer and product pair.
                    If Not (lProductID = 0) Then
                        sSQL = ""
                        sCriteria = "CustomerID=" & lCustomerID & " AND ProductID=" & lProductID
                        oNode = oValuesNode.selectSingleNode("txtReferenceNumber_R" & lProductIndex)
                        If Not oNode Is Nothing Then
                            ' ReferenceNumber opens the SET list in both cases, so every later
                            ' column is prefixed with a comma.
                            sSQL = sSQL & "ReferenceNumber=" & gsStr2Sql(oNode.text)
                        Else
                            sSQL = sSQL & "ReferenceNumber=null"
                        End If

                        oNode = oValuesNode.selectSingleNode("cboCurrUnit_R" & lProductIndex)
                        If Not oNode Is Nothing Then
                            ' CurrUnit is updated only when supplied, and is never cleared.
                            sSQL = sSQL & ",CurrUnit=" & gsStr2Sql(oNode.text)
                        End If
                        oPriceDiscountsNode = oValuesNode.selectSingleNode("txtXmlDetailValues_R" & lProductIndex)
                        If Not oPriceDiscountsNode Is Nothing Then
                            oPriceDiscountsNode = oPriceDiscountsNode.selectSingleNode("DlgParams")
                        End If
                        ' Within DlgParams, every missing field is written as null, except
                        ' PriceDecimals, which falls back to 2.
                        If Not oPriceDiscountsNode Is Nothing Then

                            oNode = oPriceDiscountsNode.selectSingleNode("txtName1")
                            If Not oNode Is Nothing Then
                                sSQL = sSQL & ",Name1=" & gsStr2Sql(oNode.text)
                            Else
                                sSQL = sSQL & ",Name1=null"
                            End If

                            oNode = oPriceDiscountsNode.selectSingleNode("txtName2")
                            If Not oNode Is Nothing Then
                                sSQL = sSQL & ",Name2=" & gsStr2Sql(oNode.text)
                            Else
                                sSQL = sSQL & ",Name2=null"
                            End If

                            oNode = oPriceDiscountsNode.selectSingleNode("cboPriceDecimals")
                            If Not oNode Is Nothing Then
                                sSQL = sSQL & ",PriceDecimals=" & Str(Val(oNode.text))
                            Else
                                sSQL = sSQL & ",PriceDecimals=2"
                            End If
                            oNode = oPriceDiscountsNode.selectSingleNode("txtPriceText")
                            If Not oNode Is Nothing Then
                                sSQL = sSQL & ",PriceText=" & gsStr2Sql(oNode.text)
                            Else
                                sSQL = sSQL & ",PriceText=null"
                            End If
                            oNode = oPriceDiscountsNode.selectSingleNode("txtPriceDate")
                            If Not oNode Is Nothing Then
                                ' A present but invalid date clears PriceDate, exactly as a
                                ' missing date does.
                                If gbDate(oNode.text) Then
                                    sSQL = sSQL & ",PriceDate=" & gsDate2Sql(oNode.text)
                                Else
                                    sSQL = sSQL & ",PriceDate=null"
                                End If
                            Else
                                sSQL = sSQL & ",PriceDate=null"
                            End If

                            oNode = oPriceDiscountsNode.selectSingleNode("txtDescriptionText")
                            If Not oNode Is Nothing Then
                                sSQL = sSQL & ",DescriptionText=" & gsStr2Sql(oNode.text)
                            Else
                                sSQL = sSQL & ",DescriptionText=null"
                            End If


                            If Not (sSQL = "") Then
                                glDBUpdate(oClientInfo, "tdProductCustomers", sSQL, sCriteria)
                            End If

                            ' Tier prices are rebuilt from scratch. The delete keeps the Quantity
                            ' 0 base row and rows with a non-zero VariantID.
                            glDBDelete(oClientInfo, "tdProductCustomerPrices", sCriteria & " AND Quantity>0 AND VariantID=0")
                            For lPriceDiscountIndex = 0 To lMAXPRICEDISCOUNTS - 1
                                oNode = oPriceDiscountsNode.selectSingleNode("txtPriceQuantity_R" & lPriceDiscountIndex)
                                oProductNode = oPriceDiscountsNode.selectSingleNode("txtPrice_R" & lPriceDiscountIndex)
                                If Not oNode Is Nothing And Not oProductNode Is Nothing Then
                                    If IsNumeric(oNode.text) AndAlso IsNumeric(oProductNode.text) AndAlso CDbl(oNode.text) > 0 Then
                                        sSQL = "INSERT INTO tdProductCustomerPrices(PriceID,CustomerID,ProductID,Quantity,Price) VALUES( " & _
                                                glGetNextRecordID(oClientInfo, "tdProductCustomerPrices") & _
                                                "," & lCustomerID & "," & lProductID & "," & Str(CDbl(oNode.text)) & "," & Str(CDbl(oProductNode.text)) & ")"

                                        glDBExecute(oClientInfo, sSQL)
                                    End If
                                End If
                            Next

                            ' Tier discounts are rebuilt the same way, and here only quantities
                            ' above zero are inserted.
                            glDBDelete(oClientInfo, "tdProductCustomerDiscounts", sCriteria & " AND Quantity>0 AND VariantID=0")

                            For lPriceDiscountIndex = 0 To lMAXPRICEDISCOUNTS - 1
                                oNode = oPriceDiscountsNode.selectSingleNode("txtDiscountQuantity_R" & lPriceDiscountIndex)
                                oProductNode = oPriceDiscountsNode.selectSingleNode("txtDiscount_R" & lPriceDiscountIndex)
                                If Not oNode Is Nothing And Not oProductNode Is Nothing Then
                                    If IsNumeric(oNode.text) AndAlso IsNumeric(oProductNode.text) AndAlso CDbl(oNode.text) > 0 Then
                                        sSQL = "INSERT INTO tdProductCustomerDiscounts(DiscountID,CustomerID,ProductID,Quantity,Discount) VALUES( " & _
                                                glGetNextRecordID(oClientInfo, "tdProductCustomerDiscounts") & _
                                                "," & lCustomerID & "," & lProductID & "," & Str(CDbl(oNode.text)) & "," & Str(CDbl(oProductNode.text)) & ")"

                                        glDBExecute(oClientInfo, sSQL)
                                    End If
                                End If
                            Next
                        Else

                            ' Without DlgParams, only ReferenceNumber and CurrUnit change. Tiers
                            ' and detail columns stay as stored.
                            If Not (sSQL = "") Then
                                glDBUpdate(oClientInfo, "tdProductCustomers", sSQL, sCriteria)
                            End If
                        End If


                        ' Base price upsert: numeric text updates the existing Quantity 0 row or
                        ' inserts one, non-numeric text changes nothing, and a missing node
                        ' deletes the row.
                        oNode = oValuesNode.selectSingleNode("txtPrice_R" & lProductIndex)
                        If Not oNode Is Nothing Then
                            If IsNumeric(oNode.text) Then
                                If Not (gbDBExists(oClientInfo, "Price", "tdProductCustomerPrices", _
                                    sCriteria & " AND Quantity=0  AND VariantID=0", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceMain)) Then

                                    sSQL = "INSERT INTO tdProductCustomerPrices(PriceID,CustomerID,ProductID,Quantity,Price) VALUES( " & _
                                            glGetNextRecordID(oClientInfo, "tdProductCustomerPrices") & _
                                            "," & lCustomerID & "," & lProductID & ",0," & Str(CDbl(oNode.text)) & ")"
                                    glDBExecute(oClientInfo, sSQL)
                                Else
                                    glDBUpdate(oClientInfo, "tdProductCustomerPrices", "Price=" & _
                                                Str(CDbl(oNode.text)), sCriteria & " AND Quantity=0  AND VariantID=0")
                                End If
                            End If
                        Else
                            glDBDelete(oClientInfo, "tdProductCustomerPrices", sCriteria & " AND Quantity=0  AND VariantID=0")
                        End If

                        ' The base discount uses the same three-way rule as the base price.
                        oNode = oValuesNode.selectSingleNode("txtDiscount_R" & lProductIndex)
                        If Not oNode Is Nothing Then
                            If IsNumeric(oNode.text) Then
                                If Not (gbDBExists(oClientInfo, "Discount", "tdProductCustomerDiscounts", _
                                    sCriteria & " AND Quantity=0  AND VariantID=0", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceMain)) Then
                                    sSQL = "INSERT INTO tdProductCustomerDiscounts(DiscountID,CustomerID,ProductID,Quantity,Discount) VALUES( " & _
                                            glGetNextRecordID(oClientInfo, "tdProductCustomerDiscounts") & _
                                            "," & lCustomerID & "," & lProductID & ",0," & Str(CDbl(oNode.text)) & ")"
                                    glDBExecute(oClientInfo, sSQL)
                                Else
                                    glDBUpdate(oClientInfo, "tdProductCustomerDiscounts", "Discount=" & _
                                                Str(CDbl(oNode.text)), sCriteria & " AND Quantity=0  AND VariantID=0")
                                End If
                            End If
                        Else
                            glDBDelete(oClientInfo, "tdProductCustomerDiscounts", sCriteria & " AND Quantity=0  AND VariantID=0")
                        End If
                    End If
                End If

            Next

            ' The commit result becomes the return value after all ten rows have been processed.
            gbUpdateCustomerProducts = oClientInfo.oDataConn.gbCommitTrans(oClientInfo)

        Catch ex As Exception
            ' Logs the error, rolls back every row written during this call, and rethrows the
            ' exception to the caller.
            oClientInfo.LogSysEvent("Error in gbUpdateCustomerProducts: " & ex.Message)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Throw ex
        End Try
    End Function
#End Region

End Class
