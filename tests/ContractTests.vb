Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.Sales.Contracts
Imports dorrador.Web
Imports Xunit

' Part 003: sales contracts on the contract of tests/data/contracts.sql (contract 9301, monthly
' invoices of type 94 from template order 9300, January to December 2026).
<Collection("Core")>
Public Class ContractTests
    Private Const msFilter As String = "<DlgParams><txtCustomerFromExt>CT-1</txtCustomerFromExt><txtCustomerToExt>CT-1</txtCustomerToExt><txtToDate>2026-03-31</txtToDate></DlgParams>"
    Private ReadOnly moCore As CoreFixture

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
        TestData.gLoadOnce(oCore.oClientInfo, "contracts.sql")
    End Sub

    Private Function mlCount(ByVal sTable As String, ByVal sWhere As String) As Integer
        Return DataMethods.glGetDBCount(moCore.oClientInfo, sTable, sWhere)
    End Function

    ' Every month due up to the due date becomes an invoice copied from the template order, with a
    ' result row for its interval; a second run finds nothing due.
    <Fact>
    Public Sub CreateContractsMakesAnOrderPerDueInterval()
        Dim oClientInfo As ClientInfo = moCore.oClientInfo
        Dim lBatchID As Integer = Contracts.glCreateContracts(oClientInfo, msFilter, "CT Wartung")

        Assert.NotEqual(0, lBatchID)
        Dim rs As Recordset = DataMethods.grsGetDBRecordset(oClientInfo, "OrderID, StartDate, EndDate", "tdSalesOrderContractResults", "ContractID=9301", "", "StartDate")
        Dim colIntervals As New List(Of String)
        While Not rs.EOF
            Assert.Equal(94, DataMethods.glGetDBValue(oClientInfo, "OrderType", "tdSalesOrders", "OrderID=" & rs("OrderID").lValue))
            Assert.Equal(2D, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdSalesOrderPos", "OrderID=" & rs("OrderID").lValue & " AND ProductID=9311"))
            colIntervals.Add(rs("StartDate").dtValue.ToString("MM-dd") & "/" & rs("EndDate").dtValue.ToString("MM-dd"))
            rs.MoveNext()
        End While
        Assert.Equal("01-01/01-31 02-01/02-28 03-01/03-31", String.Join(" ", colIntervals))
        Assert.Equal(1, mlCount("tdSalesOrderContractBatches", "ContractBatchID=" & lBatchID))
        Assert.Equal(3, mlCount("tdSalesOrders s INNER JOIN tdSalesOrderContractResults r ON s.OrderID=r.OrderID", "r.ContractID=9301 AND s.CustomerID=9301 AND s.OrderSum=100"))

        Assert.Equal(0, Contracts.glCreateContracts(oClientInfo, msFilter, "CT Wartung"))
        Assert.Equal(3, mlCount("tdSalesOrderContractResults", "ContractID=9301"))
    End Sub

    ' The pre-check finds contract orders that ask for batch printing (contract 9302); creating its
    ' contracts queues one print job per form of the invoice type, with the batch description escaped.
    <Fact>
    Public Sub BatchPrintContractOrdersQueuePrintJobs()
        Dim oClientInfo As ClientInfo = moCore.oClientInfo
        Dim sFilter As String = msFilter.Replace("2026-03-31", "2026-01-31")
        Assert.Equal(0, Contracts.glCheckContractOrdersBatchPrint(oClientInfo, sFilter, "CT Wartung"))
        Assert.Equal(-1, Contracts.glCheckContractOrdersBatchPrint(oClientInfo, sFilter, "CT Wartung;CT Druck"))
        Dim lBefore As Integer = mlCount("tsPrintBatch", "")
        Contracts.glCreateContracts(oClientInfo, sFilter.Replace("</DlgParams>", "<BatchprintID>77</BatchprintID><txtBatchDataDesc>April &amp; Mai</txtBatchDataDesc></DlgParams>"), "CT Druck")
        Assert.Equal(1, mlCount("tdSalesOrderContractResults", "ContractID=9302"))
        Assert.Equal(lBefore + 2, mlCount("tsPrintBatch", ""))
        Assert.Equal(1, mlCount("tsPrintBatch", "BatchID=77 AND Parameter LIKE '%<FormID>932</FormID>%'"))
        Assert.Equal(2, mlCount("tsPrintBatch", "BatchID=77 AND Parameter LIKE '%<BatchDataDesc>April &amp; Mai</BatchDataDesc>%'"))
    End Sub

    <Fact>
    Public Sub InvalidFilterCreatesNothing()
        Assert.Equal(0, Contracts.glCreateContracts(moCore.oClientInfo, "<DlgParams>", "CT Wartung"))
        Assert.Equal(0, Contracts.glCheckContractOrdersBatchPrint(moCore.oClientInfo, "<DlgParams>", "CT Wartung"))
    End Sub

    ' The server process writes the next cancellation deadline: three months before the contract end,
    ' a year later once that day has passed.
    <Fact>
    Public Sub NextCancelDatesFromServerProcessPage()
        Dim oClientInfo As ClientInfo = moCore.oClientInfo
        Dim sPage As String = LoginPageTests.gsRunPage(New ServerProcessPage, "serverprocess.aspx", "Process=dorrador.BusinessTasks.Sales.Contracts.NextCancelDates&BatchSize=2", StockReportTests.goLoggedInSession())
        Assert.Contains("data-ok=""1""", sPage)
        Dim dtExpected As Date = New Date(2026, 9, 30)
        If dtExpected < Date.Today Then dtExpected = dtExpected.AddYears(1)
        Assert.Equal(dtExpected, DataMethods.gdtGetDBValue(oClientInfo, "NextCancelDate", "tdSalesOrderContracts", "ContractID=9301"))
    End Sub

    ' The server process spreads the contract's monthly turnover (2 months at 50) over the months of
    ' the calculation year and notes the calculation date.
    <Fact>
    Public Sub SalesValuesFromServerProcessPage()
        Dim oSession As System.Web.SessionState.HttpSessionStateContainer = StockReportTests.goLoggedInSession()
        Dim oClientInfo As ClientInfo = CType(LoginPageTests.gvntSessionValue(oSession, "ClientInfo"), ClientInfo)
        ClientValues.gbSetClientValue(oClientInfo, "SalesContractValuesCalcYear", 2026)
        Dim sPage As String = LoginPageTests.gsRunPage(New ServerProcessPage, "serverprocess.aspx", "Process=dorrador.BusinessTasks.Sales.Contracts.SalesValues", oSession)
        Assert.Contains("data-ok=""1""", sPage)
        Assert.Equal(12, mlCount("tsTempSalesContractValues", "ContractID=9301 AND SalesValue=100"))
        Assert.NotEqual("", Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "SalesContractValuesCalcDate2026"))
    End Sub

    <Theory>
    <InlineData("<DlgParams><chkAllDivisions>-1</chkAllDivisions></DlgParams>", "s.OrderType=13 AND p.PosType=1 AND a.ProductType=7 AND (s.OrderState=1 OR s.OrderState=3)")>
    <InlineData("<DlgParams><chkAllDivisions>-1</chkAllDivisions><txtProductFromExt>A'1</txtProductFromExt><cboProductGroup>X</cboProductGroup></DlgParams>", " AND p.ProductNumber>='A''1' AND a.ProductGroup='X'")>
    <InlineData("<DlgParams></DlgParams>", "(s.OrderState=1 OR s.OrderState=3) AND s.DivisionNr = 0")>
    Public Sub ReorgClauseFromFilter(ByVal sParams As String, ByVal sExpected As String)
        Assert.EndsWith(sExpected, Reorg.gsGetClause(moCore.oClientInfo, sParams))
    End Sub

    ' Reorganising a contract order position sets its product anew, keeps unit and quantity, saves
    ' the order and logs the position under a new report.
    <Fact>
    Public Sub ReorgCombinationsSavesOrderAndLogsPosition()
        Dim oClientInfo As ClientInfo = moCore.oClientInfo
        Dim lReportID As Integer = Reorg.glReorgCombinations(oClientInfo, ";9301")
        Assert.NotEqual(0, lReportID)
        Assert.Equal(1, mlCount("tdSalesOrderContractsAdminReportPos", "ReportID=" & lReportID & " AND OrderID=9300 AND OrderPosID=9301"))
        Assert.Equal(2D, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdSalesOrderPos", "OrderPosID=9301"))
        Assert.Equal("Mon", DataMethods.gsGetDBValue(oClientInfo, "Unit", "tdSalesOrderPos", "OrderPosID=9301"))
        Assert.Equal(0, Reorg.glReorgCombinations(oClientInfo, ""))
    End Sub
End Class
