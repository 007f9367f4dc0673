Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.Sales.Contracts
Imports dorrador.Web
Imports Xunit

' Part 003: sales contracts on the contract of tests/data/contracts.sql (contract 9301, monthly
' invoices of type 94 from template order 9300, January to December 2026).
<Collection("Core")>
Public Class ContractTests
    ''' <summary>
    ''' Shared filter for contract creation: customers CT-1 to CT-1, with everything due up to
    ''' 2026-03-31. Other tests build variants by replacing the date string with String.Replace, so
    ''' the date text must stay literally "2026-03-31".
    ''' </summary>
    Private Const msFilter As String = "<DlgParams><txtCustomerFromExt>CT-1</txtCustomerFromExt><txtCustomerToExt>CT-1</txtCustomerToExt><txtToDate>2026-03-31</txtToDate></DlgParams>"
    ''' <summary>
    ''' The fixture comes from the "Core" collection, so rows written by one test here are still
    ''' there for the next. That is why counts below are restricted to specific IDs or taken as
    ''' differences.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this constructor runs before every test and
    ''' passes the same data file each time.
    ''' </summary>
    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
        TestData.gLoadOnce(oCore.oClientInfo, "contracts.sql")
    End Sub

    Private Function mlCount(ByVal sTable As String, ByVal sWhere As String, ByVal ParamArray avValues() As Object) As Integer
        Return CInt(mvntValue("SELECT COUNT(*) FROM " & sTable & If(sWhere = "", "", " WHERE " & sWhere), avValues))
    End Function

    ''' <summary>
    ''' Runs a parameterised scalar query against the customer data source and returns the raw value
    ''' for the caller to convert.
    ''' </summary>
    Private Function mvntValue(ByVal sSQL As String, ByVal ParamArray avValues() As Object) As Object
        Return DataParams.gvntGetParamValue(moCore.oClientInfo, sSQL, glDataSourceCustomer, Nothing, avValues)
    End Function

    ' Every month due up to the due date becomes an invoice copied from the template order, with a
    ' result row for its interval; a second run finds nothing due.
    <Fact>
    Public Sub CreateContractsMakesAnOrderPerDueInterval()
        Dim oClientInfo As ClientInfo = moCore.oClientInfo
        ' Creates invoices for contract type "CT Wartung" within the filter and returns the ID of
        ' the batch it wrote.
        Dim lBatchID As Integer = Contracts.glCreateContracts(oClientInfo, msFilter, "CT Wartung")

        Assert.NotEqual(0, lBatchID)
        ' Ordering by StartDate puts the interval strings in month order, which the joined
        ' comparison below relies on.
        Dim rs As Recordset = DataMethods.grsGetDBRecordset(oClientInfo, "OrderID, StartDate, EndDate", "tdSalesOrderContractResults", "ContractID=9301", "", "StartDate")
        Dim colIntervals As New List(Of String)
        While Not rs.EOF
            ' Each result row must point to an order of type 94 whose position for product 9311
            ' has quantity 2.
            Assert.Equal(94, CInt(mvntValue("SELECT OrderType FROM tdSalesOrders WHERE OrderID=@p0", rs("OrderID").lValue)))
            Assert.Equal(2D, CDec(mvntValue("SELECT Quantity FROM tdSalesOrderPos WHERE OrderID=@p0 AND ProductID=9311", rs("OrderID").lValue)))
            ' Formats each interval as start/end in MM-dd, so January becomes "01-01/01-31".
            colIntervals.Add(rs("StartDate").dtValue.ToString("MM-dd") & "/" & rs("EndDate").dtValue.ToString("MM-dd"))
            rs.MoveNext()
        End While
        ' A due date of March 31 yields exactly January to March. February ends on the 28th
        ' because 2026 is not a leap year.
        Assert.Equal("01-01/01-31 02-01/02-28 03-01/03-31", String.Join(" ", colIntervals))
        Assert.Equal(1, mlCount("tdSalesOrderContractBatches", "ContractBatchID=@p0", lBatchID))
        ' The join sits in the table argument, so the count covers only orders linked to contract
        ' 9301 with customer 9301 and an order sum of 100.
        Assert.Equal(3, mlCount("tdSalesOrders s INNER JOIN tdSalesOrderContractResults r ON s.OrderID=r.OrderID", "r.ContractID=9301 AND s.CustomerID=9301 AND s.OrderSum=100"))

        ' Running again over the same range returns 0, and the result rows stay at three, so
        ' months already invoiced are not created twice.
        Assert.Equal(0, Contracts.glCreateContracts(oClientInfo, msFilter, "CT Wartung"))
        Assert.Equal(3, mlCount("tdSalesOrderContractResults", "ContractID=9301"))
    End Sub

    ' With chkCurrency and chkPriceType the order takes the customer's currency and gross prices: 50 EUR
    ' net at 0.5 EUR per USD and 19 % tax become 119 USD. Its batch is numbered with three digits.
    <Fact>
    Public Sub ContractOrderTakesCustomersCurrencyAndPriceType()
        Dim oClientInfo As ClientInfo = moCore.oClientInfo
        ' Customer 9304 has PriceType 1 and currency USD. The template order 9340 below uses
        ' PriceType 0 and EUR, so any change in the result comes from the two check boxes.
        StockReportTests.gInsert(oClientInfo, "tdCustomers", "CustomerID, CustomerNumber, Matchcode, CustomerGroup, PriceType, CurrencyUnit, PaymentConditions", 9304, "CT-4", "Dollar Inc", "CT Standard", 1, "USD", 3)
        StockReportTests.gInsert(oClientInfo, "tdSalesOrders", "OrderID, OrderNumber, OrderType, OrderState, CustomerID, DivisionNr, BookingDate, PriceType, CurrUnit", 9340, "CT-V4", 93, 1, 9304, 0, New Date(2026, 1, 1), 0, "EUR")
        StockReportTests.gInsert(oClientInfo, "tdSalesOrderPos", "OrderPosID, OrderID, PosNumber, PosType, ProductID, Quantity, UnitConversion, Unit, Price, TaxRate", 9341, 9340, 1, 1, 9311, 1, 1, "Mon", 50, 19)
        StockReportTests.gInsert(oClientInfo, "tdSalesOrderContracts", "ContractID, CustomerID, OrderID, ContractTypeName, StartDate, EndDate, PositionType, Active, PreserveCustomer, IsCanceled, CancelID", 9304, 9304, 9340, "CT Waehrung", New Date(2026, 1, 1), New Date(2026, 12, 31), 2, -1, 0, 0, 0)
        StockReportTests.gInsert(oClientInfo, "tdSalesOrderContractOrders", "ContractOrderID, ContractID, ContractTermID, OrderType, DueDateFirst, BatchPrint, PrintQuantity", 9304, 9304, 9301, 94, 0, 0, 1)
        ' Worked through: 50 EUR at 0.5 EUR per USD gives 100 USD net, and 19 % tax on that gives
        ' 119.
        StockReportTests.gInsert(oClientInfo, "tdCurrencyRates", "CurrUnit, ValidFrom, CurrRate", "USD", New Date(2000, 1, 1), 0.5)
        StockReportTests.gInsert(oClientInfo, "tdCurrencyRates", "CurrUnit, ValidFrom, CurrRate", "EUR", New Date(2000, 1, 1), 1)
        ' The Finally removes both rate rows, which share the ValidFrom date 2000-01-01, whether
        ' or not the asserts pass. The other rows inserted here remain.
        Try
            ' A due date of January 31 yields a single January order. Both chkCurrency and
            ' chkPriceType are set to -1.
            Dim lBatchID As Integer = Contracts.glCreateContracts(oClientInfo, "<DlgParams><txtCustomerFromExt>CT-4</txtCustomerFromExt><txtCustomerToExt>CT-4</txtCustomerToExt><txtToDate>2026-01-31</txtToDate><chkCurrency>-1</chkCurrency><chkPriceType>-1</chkPriceType></DlgParams>", "CT Waehrung")
            ' The batch description must end in " - " followed by exactly three digits.
            Assert.Matches(" - \d{3}$", DataParams.gvntGetParamValue(oClientInfo, "SELECT BatchDesc FROM tdSalesOrderContractBatches WHERE ContractBatchID=@p0", glDataSourceCustomer, "", lBatchID))
            Dim lOrderID As Integer = DataParams.gvntGetParamValue(oClientInfo, "SELECT OrderID FROM tdSalesOrderContractResults WHERE ContractID=@p0", glDataSourceCustomer, 0, 9304)
            Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT p.Price, s.CurrUnit, s.PriceType FROM tdSalesOrders s INNER JOIN tdSalesOrderPos p ON s.OrderID=p.OrderID WHERE s.OrderID=@p0", glDataSourceCustomer, lOrderID)
            Assert.Equal(119D, rs("Price").cValue)
            ' Joining currency and price type into one string checks both at once: "USD 1" comes
            ' from the customer row, not the template's "EUR" and 0.
            Assert.Equal("USD 1", rs("CurrUnit").sValue & " " & rs("PriceType").lValue)
        Finally
            DataParams.glParamExecute(oClientInfo, "DELETE FROM tdCurrencyRates WHERE ValidFrom=@p0", glDataSourceCustomer, New Date(2000, 1, 1))
        End Try
    End Sub

    ' The pre-check finds contract orders that ask for batch printing (contract 9302); creating its
    ' contracts queues one print job per form of the invoice type, with the batch description escaped.
    <Fact>
    Public Sub BatchPrintContractOrdersQueuePrintJobs()
        Dim oClientInfo As ClientInfo = moCore.oClientInfo
        ' Moving the due date to January 31 limits each contract to one interval.
        Dim sFilter As String = msFilter.Replace("2026-03-31", "2026-01-31")
        ' The contract type argument is a semicolon-separated list. Only when "CT Druck" is
        ' included does the check return -1, VB's True.
        Assert.Equal(0, Contracts.glCheckContractOrdersBatchPrint(oClientInfo, sFilter, "CT Wartung"))
        Assert.Equal(-1, Contracts.glCheckContractOrdersBatchPrint(oClientInfo, sFilter, "CT Wartung;CT Druck"))
        ' The print queue may already hold jobs from other tests in the collection, so only the
        ' increase is checked.
        Dim lBefore As Integer = mlCount("tsPrintBatch", "")
        ' The batch print ID and description are appended to the filter XML. "&amp;" is the XML
        ' escape for "&", so the description read from the filter is "April & Mai".
        Contracts.glCreateContracts(oClientInfo, sFilter.Replace("</DlgParams>", "<BatchprintID>77</BatchprintID><txtBatchDataDesc>April &amp; Mai</txtBatchDataDesc></DlgParams>"), "CT Druck")
        Assert.Equal(1, mlCount("tdSalesOrderContractResults", "ContractID=9302"))
        ' Two new jobs for a single order means one job per form of invoice type 94.
        Assert.Equal(lBefore + 2, mlCount("tsPrintBatch", ""))
        Assert.Equal(1, mlCount("tsPrintBatch", "BatchID=77 AND Parameter LIKE '%<FormID>932</FormID>%'"))
        ' Both jobs must carry the description escaped again as "&amp;" inside their Parameter
        ' XML.
        Assert.Equal(2, mlCount("tsPrintBatch", "BatchID=77 AND Parameter LIKE '%<BatchDataDesc>April &amp; Mai</BatchDataDesc>%'"))
    End Sub

    ' Registered handlers of the contract events decide: GetFactor's Factor scales the quantities, a
    ' CreateOrder handler setting RejectOrder keeps the order from being saved.
    <Fact>
    Public Sub EventHandlersSetFactorAndRejectOrders()
        Dim oClientInfo As ClientInfo = moCore.oClientInfo
        ' Registers ContractEventHandler for publisher 'Contracts' as active (-1). The event ID
        ' and event name are bound as @p0 and @p1.
        Dim sRegister As String = "INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active) VALUES (@p0, 'Contracts', @p1, 'dorrador.Tests', 'dorrador.Tests.ContractEventHandler', 1, -1)"
        DataParams.glParamExecute(oClientInfo, sRegister, glDataSourceSystem, 90301, "GetFactor")
        DataParams.glParamExecute(oClientInfo, sRegister, glDataSourceSystem, 90302, "CreateOrder")
        ' The Finally removes both registrations even if creation throws, so later runs in the
        ' collection do not call the handler.
        Try
            ' A due date of February 28 covers the January and February intervals of contract
            ' 9303.
            Contracts.glCreateContracts(oClientInfo, msFilter.Replace("2026-03-31", "2026-02-28"), "CT Ereignis")
        Finally
            DataParams.glParamExecute(oClientInfo, "DELETE FROM tsSysEvents WHERE EventID IN (90301, 90302)", glDataSourceSystem)
        End Try
        ' January is created with three times the quantity, February is rejected.
        Assert.Equal(1, mlCount("tdSalesOrderContractResults", "ContractID=9303"))
        Dim lOrderID As Integer = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdSalesOrderContractResults", "ContractID=9303")
        ' The expected 6 is the handler's factor 3 applied to a quantity of 2.
        Assert.Equal(6D, CDec(mvntValue("SELECT Quantity FROM tdSalesOrderPos WHERE OrderID=@p0 AND ProductID=9311", lOrderID)))
    End Sub

    ''' <summary>
    ''' An unclosed "&lt;DlgParams&gt;" is not valid XML. Both calls must return 0 instead of
    ''' throwing or creating anything.
    ''' </summary>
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
        ' Runs the page with the process name and BatchSize=2 in the query string, under a
        ' logged-in session. data-ok="1" in the output marks a successful run.
        Dim sPage As String = LoginPageTests.gsRunPage(New ServerProcessPage, "serverprocess.aspx", "Process=dorrador.BusinessTasks.Sales.Contracts.NextCancelDates&BatchSize=2", StockReportTests.goLoggedInSession())
        Assert.Contains("data-ok=""1""", sPage)
        ' The end date of contract 9301 is 2026-12-31, and three months earlier is 2026-09-30. Run
        ' on 2026-10-05, the test expects 2027-09-30 instead.
        Dim dtExpected As Date = New Date(2026, 9, 30)
        If dtExpected < Date.Today Then dtExpected = dtExpected.AddYears(1)
        Assert.Equal(dtExpected, DataMethods.gdtGetDBValue(oClientInfo, "NextCancelDate", "tdSalesOrderContracts", "ContractID=9301"))
    End Sub

    ' A deadline counted from the end date leaves a contract without end date as it was.
    <Fact>
    Public Sub NextCancelDateStaysWithoutEndDate()
        Dim oClientInfo As ClientInfo = moCore.oClientInfo
        ' Contract 9305 is inserted without an EndDate and with a NextCancelDate of 2030-06-30.
        ' The process must leave that value unchanged.
        StockReportTests.gInsert(oClientInfo, "tdSalesOrderContracts", "ContractID, CustomerID, OrderID, ContractTypeName, StartDate, PositionType, Active, PreserveCustomer, IsCanceled, CancelID, NextCancelDate", 9305, 9301, 9300, "CT Offen", New Date(2026, 1, 1), 2, -1, 0, 0, 9301, New Date(2030, 6, 30))
        Try
            Dim sPage As String = LoginPageTests.gsRunPage(New ServerProcessPage, "serverprocess.aspx", "Process=dorrador.BusinessTasks.Sales.Contracts.NextCancelDates", StockReportTests.goLoggedInSession())
            Assert.Contains("data-ok=""1""", sPage)
            Assert.Equal(New Date(2030, 6, 30), DataMethods.gdtGetDBValue(oClientInfo, "NextCancelDate", "tdSalesOrderContracts", "ContractID=9305"))
        Finally
            ' The Finally deletes contract 9305, so the shared data keeps only the contracts from
            ' the data file.
            DataParams.glParamExecute(oClientInfo, "DELETE FROM tdSalesOrderContracts WHERE ContractID=9305", glDataSourceCustomer)
        End Try
    End Sub

    ' The page shows the errors of its run, not those the client collected before.
    <Fact>
    Public Sub ServerProcessPageShowsErrorsOfThisRunOnly()
        Dim oSession As System.Web.SessionState.HttpSessionStateContainer = StockReportTests.goLoggedInSession()
        ' Records an error in the session's ClientInfo before the run. The page must still render
        ' an empty error list.
        CType(LoginPageTests.gvntSessionValue(oSession, "ClientInfo"), ClientInfo).oErrors.bAdd("Fehler einer früheren Anfrage")
        Dim sPage As String = LoginPageTests.gsRunPage(New ServerProcessPage, "serverprocess.aspx", "Process=dorrador.BusinessTasks.Sales.Contracts.NextCancelDates", oSession)
        Assert.Contains("<ul class=""errors""></ul>", sPage)
    End Sub

    ' The server process spreads the contract's monthly turnover (2 months at 50) over the months of
    ' the calculation year and notes the calculation date.
    <Fact>
    Public Sub SalesValuesFromServerProcessPage()
        Dim oSession As System.Web.SessionState.HttpSessionStateContainer = StockReportTests.goLoggedInSession()
        Dim oClientInfo As ClientInfo = CType(LoginPageTests.gvntSessionValue(oSession, "ClientInfo"), ClientInfo)
        ' The "ClientValue." prefix in the query string supplies SalesContractValuesCalcYear=2026
        ' to the process.
        Dim sPage As String = LoginPageTests.gsRunPage(New ServerProcessPage, "serverprocess.aspx", "Process=dorrador.BusinessTasks.Sales.Contracts.SalesValues&ClientValue.SalesContractValuesCalcYear=2026", oSession)
        Assert.Contains("data-ok=""1""", sPage)
        ' Expects twelve rows of 100, one for each month of 2026.
        Assert.Equal(12, mlCount("tsTempSalesContractValues", "ContractID=9301 AND SalesValue=100"))
        ' The calculation date is stored under a property name that ends with the year.
        Assert.NotEqual("", Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "SalesContractValuesCalcDate2026"))
    End Sub

    ' A half-yearly contract billed at period end from November to February books nothing in its
    ' first year: its half-year ends in the next one.
    <Fact>
    Public Sub SalesValuesOfHalfYearEndingNextYear()
        Dim oClientInfo As ClientInfo = moCore.oClientInfo
        ' Adds a term, contract and contract order that the Finally later deletes.
        StockReportTests.gInsert(oClientInfo, "tdSalesOrderContractTerms", "TermID, IntervallValue, IntervallType, StandardIntervall, SplitOrders", 9306, 1, 4, 0, 0)
        StockReportTests.gInsert(oClientInfo, "tdSalesOrderContracts", "ContractID, CustomerID, OrderID, ContractTypeName, StartDate, EndDate, PositionType, Active, PreserveCustomer, IsCanceled, CancelID", 9306, 9301, 9300, "CT Halbjahr", New Date(2026, 11, 1), New Date(2027, 2, 28), 2, -1, 0, 0, 0)
        StockReportTests.gInsert(oClientInfo, "tdSalesOrderContractOrders", "ContractOrderID, ContractID, ContractTermID, OrderType, DueDateFirst, BatchPrint, PrintQuantity", 9306, 9306, 9306, 94, 0, 0, 1)
        Try
            Dim sPage As String = LoginPageTests.gsRunPage(New ServerProcessPage, "serverprocess.aspx", "Process=dorrador.BusinessTasks.Sales.Contracts.SalesValues&ClientValue.SalesContractValuesCalcYear=2026", StockReportTests.goLoggedInSession())
            Assert.Contains("data-ok=""1""", sPage)
            Assert.Equal(0, mlCount("tsTempSalesContractValues", "ContractID=9306"))
        Finally
            ' Deletes in reverse order of insertion: contract order, then contract, then term.
            ' Each row is removed before the row it refers to.
            DataParams.glParamExecute(oClientInfo, "DELETE FROM tdSalesOrderContractOrders WHERE ContractOrderID=9306", glDataSourceCustomer)
            DataParams.glParamExecute(oClientInfo, "DELETE FROM tdSalesOrderContracts WHERE ContractID=9306", glDataSourceCustomer)
            DataParams.glParamExecute(oClientInfo, "DELETE FROM tdSalesOrderContractTerms WHERE TermID=9306", glDataSourceCustomer)
        End Try
    End Sub

    ''' <summary>
    ''' Only the end of the generated clause is compared. Case one: all divisions drops the division
    ''' condition. Case two: the product bound's quote is doubled to 'A''1'. Case three: empty
    ''' params restrict to division 0.
    ''' </summary>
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
        ' The argument is a semicolon-led list of position IDs. An empty list returns 0, meaning
        ' no report is written.
        Dim lReportID As Integer = Reorg.glReorgCombinations(oClientInfo, ";9301")
        Assert.NotEqual(0, lReportID)
        Assert.Equal(1, mlCount("tdSalesOrderContractsAdminReportPos", "ReportID=@p0 AND OrderID=9300 AND OrderPosID=9301", lReportID))
        ' Quantity 2 and unit "Mon" remain as stored in the data file after reorganisation.
        Assert.Equal(2D, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdSalesOrderPos", "OrderPosID=9301"))
        Assert.Equal("Mon", DataMethods.gsGetDBValue(oClientInfo, "Unit", "tdSalesOrderPos", "OrderPosID=9301"))
        Assert.Equal(0, Reorg.glReorgCombinations(oClientInfo, ""))
    End Sub
End Class

''' <summary>A handler of the contract events of contract 9303: factor 3, orders of intervals after January rejected.</summary>
Public Class ContractEventHandler
    Implements Sys.Main.ISysEvents2

    ''' <summary>
    ''' oParam must be a DynamicObject, or the cast throws. Changes made to its properties are how
    ''' this handler reports back; bCancel and sMsg are left untouched.
    ''' </summary>
    Public Sub OnBefore(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bCancel As Boolean, ByRef sMsg As String) Implements Sys.Main.ISysEvents2.OnBefore
        Dim oDyn As Sys.Tools.DynamicObject = CType(oParam, Sys.Tools.DynamicObject)
        ' Returns early for every other contract, so registering this handler does not affect
        ' other contracts' runs.
        If oDyn.lProp("ContractID") <> 9303 Then Return
        If sEventName = "GetFactor" Then oDyn.Prop("Factor") = 3
        ' An interval starting in January is kept and every later month is rejected. With a due
        ' date of February, this leaves only January.
        If sEventName = "CreateOrder" AndAlso oDyn.dtProp("StartDate").Month > 1 Then oDyn.Prop("RejectOrder") = True
    End Sub

    ''' <summary>
    ''' Empty, but the ISysEvents2 interface requires it.
    ''' </summary>
    Public Sub OnAfter(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bError As Boolean, ByRef sMsg As String) Implements Sys.Main.ISysEvents2.OnAfter
    End Sub

    ''' <summary>
    ''' Empty, but the ISysEvents2 interface requires it.
    ''' </summary>
    Public Sub OnInfo(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef sMsg As String) Implements Sys.Main.ISysEvents2.OnInfo
    End Sub
End Class
