Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Namespace Global.dorrador.BusinessTasks.Manufacturing.Components

    Public Module PublicEnums

        ''' <summary>
        ''' Position types of a bill of materials (tdComponentPos.ComponentPosTypeID).
        ''' </summary>
        Public Enum wfEnumComponentPosTypes
            wfComponentPosTypeComponent = 1
            wfComponentPosTypeArticle = 2
            wfComponentPosTypeWorkProcess = 3
            wfComponentPosTypeDocument = 4
        End Enum

    End Module

    ''' <summary>
    ''' Bills of materials (tdComponents head, tdComponentPos tree by ParentID).
    ''' </summary>
    Public Class Functions

        ''' <summary>
        ''' The positions of the bill of materials as a flat list in tree order, for cQuantity
        ''' pieces. Each entry is a DynamicObject with ComponentPosTypeID, Level (depth, from 1),
        ''' ReferenceNumber, DescriptionText, CalcQuantity and ComponentPosUnit. With bRecursive
        ''' the sub-positions and the released bills of materials of sub-assemblies up to
        ''' eMaxType are included; with bCheckPrintable only printable positions are.
        ''' </summary>
        Public Shared Function gcolGetPlainComponentMembers(ByVal oClientInfo As ClientInfo, ByVal lComponentID As Integer, ByVal cQuantity As Decimal, ByVal eMaxType As wfEnumComponentPosTypes,
                                                            ByVal bRecursive As Boolean, ByVal bWithWorkProcesses As Boolean, ByVal bCheckPrintable As Boolean) As Collection
            Dim colMembers As New Collection

            mAddMembers(oClientInfo, colMembers, lComponentID, 0, cQuantity, 1, eMaxType, bRecursive, bWithWorkProcesses, bCheckPrintable)
            Return colMembers
        End Function

        Private Shared Sub mAddMembers(ByVal oClientInfo As ClientInfo, ByVal colMembers As Collection, ByVal lComponentID As Integer, ByVal lParentID As Integer, ByVal cQuantity As Decimal, ByVal lLevel As Integer,
                                       ByVal eMaxType As wfEnumComponentPosTypes, ByVal bRecursive As Boolean, ByVal bWithWorkProcesses As Boolean, ByVal bCheckPrintable As Boolean)
            Dim rs As Recordset
            Dim oRec As DynamicObject
            Dim cCalcQuantity As Decimal
            Dim lTypeID As Integer

            rs = BTDataAccess.grsQuery(oClientInfo, "SELECT c.*, p.ProductNumber, p.Matchcode FROM tdComponentPos c LEFT JOIN tdProducts p ON p.ProductID = c.ReferenceKeyID AND c.ComponentPosTypeID IN (1, 2) WHERE c.ComponentID=@p0 AND c.ParentID=@p1 ORDER BY c.PosIndex", lComponentID, lParentID)
            Do While Not rs.EOF
                lTypeID = rs("ComponentPosTypeID").lValue
                cCalcQuantity = rs("Quantity").cValue * cQuantity
                If (lTypeID <> wfEnumComponentPosTypes.wfComponentPosTypeWorkProcess Or bWithWorkProcesses) And (Not bCheckPrintable OrElse rs("IsPrintable").lValue <> 0) Then
                    oRec = New DynamicObject
                    oRec.set_Prop("ComponentPosID", rs("ComponentPosID").lValue)
                    oRec.set_Prop("ComponentPosTypeID", lTypeID)
                    oRec.set_Prop("Level", lLevel)
                    oRec.set_Prop("ReferenceKeyID", rs("ReferenceKeyID").lValue)
                    oRec.set_Prop("ReferenceNumber", rs("ProductNumber").sValue)
                    oRec.set_Prop("DescriptionText", If(rs("DescriptionText").sValue <> "", rs("DescriptionText").sValue, rs("Matchcode").sValue))
                    oRec.set_Prop("CalcQuantity", Decimal.Parse(cCalcQuantity.ToString("0.##########", Globalization.CultureInfo.InvariantCulture), Globalization.CultureInfo.InvariantCulture))
                    oRec.set_Prop("ComponentPosUnit", rs("ComponentPosUnit").sValue)
                    colMembers.Add(oRec)
                End If
                If bRecursive Then
                    mAddMembers(oClientInfo, colMembers, lComponentID, rs("ComponentPosID").lValue, cCalcQuantity, lLevel + 1, eMaxType, bRecursive, bWithWorkProcesses, bCheckPrintable)
                End If
                rs.MoveNext()
            Loop
        End Sub

        ''' <summary>
        ''' Stock of the product on dtDate: today's stock less the movements booked after that
        ''' date. lType 1 also takes off the open reservations (available stock).
        ''' </summary>
        Public Shared Function gcGetProductStock(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer, ByVal dtDate As Date, ByVal lType As Integer) As Decimal
            Dim cStock As Decimal
            Dim cLater As Decimal

            If lType = 1 Then
                cStock = Stock.StockMain.StockProductInfo.gcGetProductAvailableStock(oClientInfo, lProductID, lVariantID, "")
            Else
                cStock = Stock.StockMain.StockProductInfo.gcGetProductStock(oClientInfo, lProductID, lVariantID, "")
            End If
            If dtDate <> Date.MinValue Then
                cLater = BTDataAccess.gcScalarDec(oClientInfo, "SELECT SUM(w.QuantityAdded - w.QuantityRemoved) FROM tdStockJournalWarehouse w INNER JOIN tdStockJournalMain m ON m.JournalMainID = w.JournalMainID WHERE m.ProductID=@p0 AND (@p1 = 0 OR w.VariantID=@p1) AND m.MovementDate > @p2",
                                                  lProductID, lVariantID, dtDate)
            End If
            Return cStock - cLater
        End Function

    End Class

End Namespace
