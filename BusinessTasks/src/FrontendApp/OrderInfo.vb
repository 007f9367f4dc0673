Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Namespace Global.dorrador.FrontendApp.AspSalesTools

    ''' <summary>Texts about a sales order and its positions for pages and printouts (HTML).</summary>
    Public Class SalesOrderInfo

        ''' <summary>The variant combination of a position: one line per variant line, "quantity × variant".</summary>
        Public Shared Function gsGetCombinationsText(ByVal oClientInfo As ClientInfo, ByVal oOrder As BusinessTasks.Sales.Orders.SalesOrder, ByVal oPos As BusinessTasks.Sales.Orders.SalesOrderPos) As String
            Return OrderInfoTools.gsGetVariantLines(oClientInfo, oPos.Variants, "clsComb", True)
        End Function

        ''' <summary>The variants (serial numbers, charges) of a position as a table (bHTML) or as lines of text.</summary>
        Public Shared Function gsGetVariantsText(ByVal oClientInfo As ClientInfo, ByVal oOrder As BusinessTasks.Sales.Orders.SalesOrder, ByVal oPos As BusinessTasks.Sales.Orders.SalesOrderPos, Optional ByVal bHTML As Boolean = True) As String
            Return OrderInfoTools.gsGetVariantLines(oClientInfo, oPos.Variants, "trSerialNumbers", bHTML)
        End Function

        ''' <summary>The quantity formula of a position (tdQuantityFormulas.FormulaText of its FormulaID), "" if it has none.</summary>
        Public Shared Function gsGetQuantityFormulaText(ByVal oClientInfo As ClientInfo, ByVal oOrder As BusinessTasks.Sales.Orders.SalesOrder, ByVal oPos As BusinessTasks.Sales.Orders.SalesOrderPos) As String
            Return OrderInfoTools.gsGetQuantityFormula(oClientInfo, oPos.oMember)
        End Function

        ''' <summary>The payment condition(s) of the order (tdPaymentConditions.ConditionDesc of its payment lines).</summary>
        Public Shared Function gsGetPaymentText(ByVal oClientInfo As ClientInfo, ByVal oOrder As BusinessTasks.Sales.Orders.SalesOrder) As String
            Dim colConditions As New List(Of Integer)
            For Each oPayment As BusinessTasks.Sales.Orders.SalesOrderPayment In oOrder.Payments
                colConditions.Add(oPayment.oMember.lProp("PaymentCondition"))
            Next
            Return OrderInfoTools.gsGetPaymentConditions(oClientInfo, colConditions)
        End Function

    End Class

    ''' <summary>The lookups behind the order texts of sales and purchase orders.</summary>
    Public Class OrderInfoTools

        ''' <summary>
        ''' One line per variant line (oMember: VariantID, Quantity): "quantity × description" with the
        ''' description of tdProductVariants. HTML: a table with the id or class sMarker.
        ''' </summary>
        Public Shared Function gsGetVariantLines(ByVal oClientInfo As ClientInfo, ByVal colVariants As IEnumerable, ByVal sMarker As String, ByVal bHTML As Boolean) As String
            Dim colLines As New List(Of String)
            For Each oVar As Object In colVariants
                Dim oMember As DynamicObject = oVar.oMember
                Dim sDesc As String = DataTypeFunctions.gsCStr(DataParams.gvntGetParamValue(oClientInfo, "SELECT VariantDesc FROM tdProductVariants WHERE VariantID=@p0", PublicEnums.wfEnumDataSources.wfDataSourceDefault, "", oMember.lProp("VariantID")))
                If sDesc = "" Then sDesc = oMember.sProp("VariantID")
                colLines.Add(DataTypeFunctions.gsFormatNumber(oMember.cProp("Quantity"), oMember.lProp("QuantityDecimals")) & " x " & sDesc)
            Next
            If colLines.Count = 0 Then Return ""
            If Not bHTML Then Return String.Join(Constants.vbCrLf, colLines)
            Dim sHTML As String = If(sMarker = "clsComb", "<table class='clsComb'>", "<table id='" & sMarker & "'>")
            For Each sLine As String In colLines
                sHTML &= "<tr><td>" & Global.System.Web.HttpUtility.HtmlEncode(sLine) & "</td></tr>"
            Next
            Return sHTML & "</table>"
        End Function

        Public Shared Function gsGetQuantityFormula(ByVal oClientInfo As ClientInfo, ByVal oPosMember As DynamicObject) As String
            If oPosMember.lProp("FormulaID") = 0 Then Return ""
            Return DataTypeFunctions.gsCStr(DataParams.gvntGetParamValue(oClientInfo, "SELECT FormulaText FROM tdQuantityFormulas WHERE FormulaID=@p0", PublicEnums.wfEnumDataSources.wfDataSourceDefault, "", oPosMember.lProp("FormulaID")))
        End Function

        Public Shared Function gsGetPaymentConditions(ByVal oClientInfo As ClientInfo, ByVal colConditions As List(Of Integer)) As String
            Dim colTexts As New List(Of String)
            For Each lCondition As Integer In colConditions
                If lCondition <> 0 Then colTexts.Add(DataTypeFunctions.gsCStr(DataParams.gvntGetParamValue(oClientInfo, "SELECT ConditionDesc FROM tdPaymentConditions WHERE ConditionID=@p0", PublicEnums.wfEnumDataSources.wfDataSourceDefault, "", lCondition)))
            Next
            Return String.Join("<br>", colTexts)
        End Function

    End Class

End Namespace

Namespace Global.dorrador.FrontendApp.AspPurchaseTools

    ''' <summary>Texts about a purchase order and its positions for pages and printouts (HTML).</summary>
    Public Class PurchaseOrderInfo

        ''' <summary>The variants (serial numbers, charges) of a position as a table (bHTML) or as lines of text.</summary>
        Public Shared Function gsGetVariantsText(ByVal oClientInfo As ClientInfo, ByVal oOrder As Object, ByVal oPos As Object, Optional ByVal bHTML As Boolean = True) As String
            Return AspSalesTools.OrderInfoTools.gsGetVariantLines(oClientInfo, oPos.Variants, "trSerialNumbers", bHTML)
        End Function

        ''' <summary>The quantity formula of a position, "" if it has none.</summary>
        Public Shared Function gsGetQuantityFormulaText(ByVal oClientInfo As ClientInfo, ByVal oOrder As Object, ByVal oPos As Object) As String
            Return AspSalesTools.OrderInfoTools.gsGetQuantityFormula(oClientInfo, oPos.oMember)
        End Function

        ''' <summary>The payment condition of the order (its PaymentCondition property).</summary>
        Public Shared Function gsGetPaymentText(ByVal oClientInfo As ClientInfo, ByVal oOrder As Object) As String
            Dim oMember As DynamicObject = oOrder.oMember
            Return AspSalesTools.OrderInfoTools.gsGetPaymentConditions(oClientInfo, New List(Of Integer) From {oMember.lProp("PaymentCondition")})
        End Function

    End Class

End Namespace
