Imports System.Globalization
Imports dorrador.Sys.Data

Namespace Global.dorrador.FrontendApp.AspSalesTools

    ''' <summary>
    ''' The price-list page of the product edit form: grid rows _R0.._R9 with txtPriceIDOrig_Rn
    ''' (the stored row, empty for a new one), cboPriceListID_Rn, txtQuantity_Rn, txtPrice_Rn,
    ''' txtPriceUnit_Rn and cboVariantID_Rn, kept in tdPriceListProducts.
    ''' </summary>
    Public Class PriceListPricesT

        ''' <summary>
        ''' The price grid passes bPriceUnit True, so the row's PriceUnit column is written along
        ''' with the list, quantity, price and variant.
        ''' </summary>
        Public Shared Function gbUpdateProductPrices(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal sXmlValues As String) As Boolean
            Return ProductGridTools.gbUpdateGrid(oClientInfo, lProductID, sXmlValues, "tdPriceListProducts", "PriceID", "PricelistID",
                                                 "txtPriceIDOrig_R", "cboPriceListID_R", "txtPrice_R", "Price", True, "txtQuantity_R", "cboVariantID_R")
        End Function

    End Class

    ''' <summary>
    ''' The discount-list page of the product edit form: grid rows _R0.._R9 with
    ''' txtDiscountIDOrig_Rn, cboDiscountListID_Rn, txtDiscountQuantity_Rn, txtDiscount_Rn and
    ''' cboDiscountVariantID_Rn (names of its own, as both pages post in one form), kept in tdDiscountListProducts.
    ''' </summary>
    Public Class DiscountListDiscT

        Public Shared Function gbUpdateProductDiscounts(ByVal oClientInfo As ClientInfo, ByVal sProductID As String, ByVal sXmlValues As String) As Boolean
            Dim lProductID As Integer
            ' The ID arrives as text; non-numeric text returns False before any XML or database
            ' work, and "0" is rejected by gbUpdateGrid.
            If Not Integer.TryParse(sProductID, lProductID) Then Return False
            ' bPriceUnit False keeps PriceUnit out of the SQL for the discount table, although the
            ' price-unit control is still read.
            Return ProductGridTools.gbUpdateGrid(oClientInfo, lProductID, sXmlValues, "tdDiscountListProducts", "DiscountID", "DiscountListID",
                                                 "txtDiscountIDOrig_R", "cboDiscountListID_R", "txtDiscount_R", "Discount", False, "txtDiscountQuantity_R", "cboDiscountVariantID_R")
        End Function

    End Class

    Friend Class ProductGridTools

        ''' <summary>
        ''' Saves the grid rows of a product's list table in one transaction: a stored row whose
        ''' list is cleared is deleted, a stored row is updated, a new row with a list is inserted
        ''' with a new ID.
        ''' </summary>
        Friend Shared Function gbUpdateGrid(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal sXmlValues As String,
                                            ByVal sTable As String, ByVal sIDField As String, ByVal sListField As String,
                                            ByVal sOrigControl As String, ByVal sListControl As String,
                                            ByVal sValueControl As String, ByVal sValueField As String, ByVal bPriceUnit As Boolean,
                                            ByVal sQuantityControl As String, ByVal sVariantControl As String) As Boolean
            ' A product ID of 0 returns False before the XML is parsed.
            If lProductID = 0 Then Return False
            Dim oDoc As New Global.System.Xml.XmlDocument
            Try
                oDoc.LoadXml(sXmlValues)
            Catch ex As Exception
                ' Unreadable XML is logged and returns False before any transaction begins, so
                ' nothing has to be rolled back.
                oClientInfo.LogSysEvent(sTable & ": error parsing Values: " & ex.Message)
                Return False
            End Try
            Dim oRoot As Global.System.Xml.XmlNode = oDoc.DocumentElement
            ' All ten rows are written in one transaction, so a failing row leaves the grid
            ' unchanged.
            If Not oClientInfo.oDataConn.gbBeginTrans(oClientInfo) Then Return False
            Try
                ' The grid has exactly the rows _R0 to _R9; a control missing from the XML reads
                ' as 0, so an absent row has neither a stored ID nor a list and is skipped.
                For lRow As Integer = 0 To 9
                    Dim lOrigID As Integer = mlInt(oRoot, sOrigControl & lRow)
                    Dim lListID As Integer = mlInt(oRoot, sListControl & lRow)
                    Dim cQuantity As Decimal = mcDec(oRoot, sQuantityControl & lRow)
                    Dim cValue As Decimal = mcDec(oRoot, sValueControl & lRow)
                    Dim lVariantID As Integer = mlInt(oRoot, sVariantControl & lRow)
                    Dim cPriceUnit As Decimal = mcDec(oRoot, "txtPriceUnit_R" & lRow)
                    ' A missing or zero price unit is stored as 1.
                    If cPriceUnit = 0 Then cPriceUnit = 1
                    ' Clearing the list of a stored row deletes it; ProductID in the WHERE clause
                    ' limits the delete to rows of this product.
                    If lOrigID <> 0 AndAlso lListID = 0 Then
                        DataParams.glParamExecute(oClientInfo, "DELETE FROM " & sTable & " WHERE " & sIDField & "=@p0 AND ProductID=@p1",
                                                  wfEnumDataSources.wfDataSourceDB, lOrigID, lProductID)
                    ElseIf lOrigID <> 0 Then
                        ' @p6 is always passed but only appears in the SQL when bPriceUnit is set.
                        DataParams.glParamExecute(oClientInfo, "UPDATE " & sTable & " SET " & sListField & "=@p2, Quantity=@p3, " & sValueField & "=@p4, VariantID=@p5" &
                                                  If(bPriceUnit, ", PriceUnit=@p6", "") & " WHERE " & sIDField & "=@p0 AND ProductID=@p1",
                                                  wfEnumDataSources.wfDataSourceDB, lOrigID, lProductID, lListID, cQuantity, cValue, lVariantID, cPriceUnit)
                    ElseIf lListID <> 0 Then
                        ' A row is inserted only when it has no stored ID and a list is chosen; a
                        ' row with both values 0 writes nothing.
                        Dim lNewID As Integer = RecordID.glGetNextRecordID(oClientInfo, sTable)
                        DataParams.glParamExecute(oClientInfo, "INSERT INTO " & sTable & "(" & sIDField & ",ProductID," & sListField & ",Quantity," & sValueField & ",VariantID" &
                                                  If(bPriceUnit, ",PriceUnit", "") & ") VALUES (@p0,@p1,@p2,@p3,@p4,@p5" & If(bPriceUnit, ",@p6", "") & ")",
                                                  wfEnumDataSources.wfDataSourceDB, lNewID, lProductID, lListID, cQuantity, cValue, lVariantID, cPriceUnit)
                    End If
                Next
                ' The result is that of the commit, so a failed commit returns False.
                Return oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
            Catch ex As Exception
                oClientInfo.LogSysEvent("Error in gbUpdateGrid (" & sTable & "): " & ex.Message)
                ' The rollback runs before the rethrow, so the caller receives the exception
                ' rather than False.
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                Throw
            End Try
        End Function

        Private Shared Function msText(ByVal oRoot As Global.System.Xml.XmlNode, ByVal sName As String) As String
            ' The control name is used as an XPath step, so only a direct child element of the
            ' root with that name is found.
            Dim oNode As Global.System.Xml.XmlNode = oRoot.SelectSingleNode(sName)
            If oNode Is Nothing Then Return ""
            Return oNode.InnerText.Trim()
        End Function

        Private Shared Function mlInt(ByVal oRoot As Global.System.Xml.XmlNode, ByVal sName As String) As Integer
            Dim lValue As Integer
            ' A failed parse leaves lValue at 0, which the grid logic reads as "no ID" or "no
            ' list".
            Integer.TryParse(msText(oRoot, sName), lValue)
            Return lValue
        End Function

        Private Shared Function mcDec(ByVal oRoot As Global.System.Xml.XmlNode, ByVal sName As String) As Decimal
            Dim sText As String = msText(oRoot, sName)
            ' A comma is taken as the decimal separator only when no point is present: "12,5"
            ' becomes "12.5" and parses as 12.5, while "1,234.5" is left as it is and parses as
            ' 1234.5.
            If sText.Contains(",") AndAlso Not sText.Contains(".") Then sText = sText.Replace(",", ".")
            Dim cValue As Decimal
            ' Unparsable text leaves cValue at 0.
            Decimal.TryParse(sText, NumberStyles.Number, CultureInfo.InvariantCulture, cValue)
            Return cValue
        End Function

    End Class

End Namespace
