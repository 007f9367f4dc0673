Imports dorrador.Sys.Data

Namespace Global.dorrador.BusinessTasks.Sales.Orders

    ''' <summary>Variants of sales order positions.</summary>
    Public Class SalesOrderPosVarTools

        ''' <summary>
        ''' The main variant of a product variant (tdProductVariants.MainVariantID); a variant
        ''' without one is its own main variant. Variant 0 stays 0.
        ''' </summary>
        Public Shared Function glGetMainVariantID(ByVal oClientInfo As ClientInfo, ByVal lProductID As Integer, ByVal lVariantID As Integer) As Integer
            Dim lMainVariantID As Integer

            If lVariantID = 0 Then Return 0
            lMainVariantID = BTDataAccess.glScalarInt(oClientInfo, "SELECT MainVariantID FROM tdProductVariants WHERE VariantID=@p0 AND ProductID=@p1", lVariantID, lProductID)
            If lMainVariantID = 0 Then Return lVariantID
            Return lMainVariantID
        End Function

    End Class

End Namespace
