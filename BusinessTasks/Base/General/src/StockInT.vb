' Posts up to ten stock receipt rows from an XML form to tdProducts inside one transaction. Row i
' is read from the document element's children txtProductID_Ri, txtStockIn_Ri and txtValuation_Ri.
' mbUpdateProductStock adds each quantity and keeps ValuationPrice as a weighted average. If any
' row fails, the whole batch is rolled back.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Eval

Public Class StockInT

    Public Shared Function gbUpdateProductStock(ByVal oClientInfo As ClientInfo, _
                                                    ByVal sXmlValues As String) As Boolean

        Dim oXmlDoc As XmlDocument
        Dim i, lProductID As Int32
        Dim cStockIn As Decimal
        Dim cValuation As Decimal
        Try
            oXmlDoc = New XmlDocument
            ' Parse failure returns False before any transaction is opened.
            If (oXmlDoc.loadXML(sXmlValues) = False) Then
                oClientInfo.LogSysEvent("StockInT: error parsing Values: " & oXmlDoc.parseError.reason)
                Exit Function
            End If

            oClientInfo.oDataConn.gbBeginTrans(oClientInfo)

            For i = 0 To 9
                lProductID = 0
                cStockIn = 0
                cValuation = 0

                ' A missing node or unconvertible text leaves the value at 0, which makes the row
                ' skipped below.
                Try
                    lProductID = glCInt(oXmlDoc.documentElement.selectSingleNode("txtProductID_R" & i).text)
                Catch ex As Exception

                End Try

                Try
                    cStockIn = oXmlDoc.documentElement.selectSingleNode("txtStockIn_R" & i).text
                Catch ex As Exception

                End Try

                Try
                    cValuation = oXmlDoc.documentElement.selectSingleNode("txtValuation_R" & i).text
                Catch ex As Exception

                End Try

                ' Negative quantities are allowed and reduce stock; rows with no product or zero
                ' quantity are ignored.
                If lProductID <> 0 And cStockIn <> 0 Then
                    If Not mbUpdateProductStock(oClientInfo, lProductID, cStockIn, cValuation) Then
                        oClientInfo.LogSysEvent("StockInT: product " & lProductID & " not updated")
                        oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                        Return False
                    End If
                End If

            Next

            Return oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in gbUpdateProductStock: " & ex.Message)
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
            Throw ex
        End Try

    End Function

    Private Shared Function mbUpdateProductStock(ByVal oClientInfo As ClientInfo, ByVal lProductID As Int32, ByVal cQuantity As Decimal, ByVal cValuation As Decimal) As Boolean
        Dim sSQL As String
        Dim rs As Recordset
        Try
            rs = grsGetDBRecordset(oClientInfo, "Stock,ValuationPrice", "tdProducts", "ProductID=" & lProductID)
            ' An unknown product returns False, so the caller rolls back everything.
            If rs.EOF Then Return False

            ' Issues keep the current price, so the averaging formula below leaves ValuationPrice
            ' unchanged.
            If cQuantity < 0 Then
                If Not IsDBNull(rs("ValuationPrice").Value) Then
                    cValuation = rs("ValuationPrice").cValue
                Else
                    cValuation = 0
                End If
            End If

            ' When stock is not positive, or the movement brings it exactly to zero, the price is
            ' simply replaced rather than averaged.
            If rs("Stock").cValue <= 0 Then
                sSQL = "Stock = Stock + " & Str(cQuantity) & ", ValuationPrice=" & Str(cValuation)
            ElseIf rs("Stock").cValue + cQuantity = 0 Then
                sSQL = "Stock = Stock + " & Str(cQuantity) & ", ValuationPrice=" & Str(cValuation)
            Else
                ' In SQL the right-hand Stock values are read before the update, so 10 units at 5
                ' plus 10 at 8 gives (50+80)/20 = 6.5.
                sSQL = "Stock = Stock + " & Str(cQuantity) & ", ValuationPrice= ( ValuationPrice * Stock + " & Str(cValuation * cQuantity) & " ) /( Stock + " & Str(cQuantity) & " )"
            End If

            ' Success means at least one row was updated.
            Return glDBUpdate(oClientInfo, "tdProducts", sSQL, "Productid=" & lProductID) <> 0
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in glCopyCustomerTemplate: " & ex.Message)
            Throw ex
        End Try
    End Function

End Class
