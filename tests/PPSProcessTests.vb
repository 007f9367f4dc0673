Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.PPS.PPSOrders
Imports Xunit

''' <summary>Part 009: its server processes, run by ie50/system/serverprocess.aspx.</summary>
<Collection("Core")>
Public Class PPSProcessTests
    ''' <summary>
    ''' Shared fixture from the "Core" collection; each test still takes its own ClientInfo from it
    ''' through goNewClientInfo, so client state is not carried between tests.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    ''' <summary>
    ''' xUnit passes in the collection's CoreFixture instance; it is only stored here.
    ''' </summary>
    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    ''' <summary>Runs the process class as the server-process page does; True when every item succeeded.</summary>
    Private Function mbRun(ByVal oClientInfo As ClientInfo, ByVal sClass As String, ByVal sParams As String) As Boolean
        ' The process type is loaded by name from the PPSOrders assembly, with sClass added to its
        ' namespace, and then used through IServerProcess. A class name that does not match a type
        ' there fails here rather than inside the run.
        Dim oProcess As dorrador.Sys.Main.IServerProcess = CType(dorrador.Sys.Tools.BasicFunctions.CreateObject("dorrador.BusinessTasks.PPS.PPSOrders", "dorrador.BusinessTasks.PPS.PPSOrders." & sClass), dorrador.Sys.Main.IServerProcess)
        ' Success is read only from the returned markup, which must contain data-ok="1". On
        ' failure the tests show oClientInfo.oErrors.sErrText as the assert message.
        Return dorrador.Web.ServerProcessPage.gsRunProcess(oClientInfo, oProcess, sClass, sParams, 0).Contains("data-ok=""1""")
    End Function

    ''' <summary>
    ''' Builds a product of kind 8 whose bill of materials needs 3 of one new part per piece, then
    ''' an order of cQuantity of it in "Stk". An order of 4 therefore needs 12 parts.
    ''' </summary>
    Private Function mlNewOrder(ByVal oClientInfo As ClientInfo, ByVal cQuantity As Decimal) As Integer
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        Return PPSOrderFunctions.glCreatePPSOrder(oClientInfo, glNewBOM(oClientInfo, lProductID, glNewProduct(oClientInfo, 1), 3D), cQuantity, "Stk")
    End Function

    <Fact>
    Public Sub ProposalActionCreatesOrders()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        glNewBOM(oClientInfo, lProductID, glNewProduct(oClientInfo, 1), 3D)
        Dim lPPSProposalID As Integer = PPSProposalFunctions.glCreatePPSProposal(oClientInfo, lProductID, 0, 10D)
        PPSProposalEditFunctions.gbSetQuantity(oClientInfo, lPPSProposalID, 6D)

        ' The action type and the proposal IDs are passed as XML, the same way the server-process
        ' page hands over its parameters.
        Assert.True(mbRun(oClientInfo, "ProcessPPSProposalAction", "<Params><Type>CreatePPSOrder</Type><PPSProposalIDs>" & lPPSProposalID & "</PPSProposalIDs></Params>"), oClientInfo.oErrors.sErrText)

        ' The order reached through the proposal link has 6 and not 10, so the edited quantity
        ' won.
        Assert.Equal(6D, gcPPSValue(oClientInfo, "SELECT o.BaseQuantity FROM tdPPSOrders o INNER JOIN tdPPSProposalOrders p ON p.PPSOrderID = o.PPSOrderID WHERE p.PPSProposalID=@p0", lPPSProposalID))
        ' Once the order is made, the proposal's edit row is gone.
        Assert.Equal(0D, gcPPSValue(oClientInfo, "SELECT COUNT(*) FROM tsTempPPSProposalEdit WHERE PPSProposalID=@p0", lPPSProposalID))
    End Sub

    ''' <summary>Without an edited quantity the whole open quantity moves on: State1 4 less State2 1 gives State2 4.</summary>
    <Fact>
    Public Sub SetStateBooksOpenQuantity()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, 4D)
        ' Books 1 of the 4 into state 2 directly, leaving 3 open for the process to move.
        Assert.True(PPSOrderStateFunctions.gbSetOrderState(oClientInfo, lPPSOrderID, 2, 1D, True), oClientInfo.oErrors.sErrText)

        ' ChangeAction 0 with no edited quantity. The expected 4 is the 1 already in State2 plus
        ' the open 3.
        Assert.True(mbRun(oClientInfo, "ProcessPPSSetState", "<Params><State>2</State><ChangeAction>0</ChangeAction><PPSOrderIDs>" & lPPSOrderID & "</PPSOrderIDs></Params>"), oClientInfo.oErrors.sErrText)

        Assert.Equal(4D, gcPPSValue(oClientInfo, "SELECT State2 FROM tdPPSOrderStates WHERE PPSOrderID=@p0", lPPSOrderID))
    End Sub

    ''' <summary>Production (3 gives type 6) then finished (5 gives type 7): the parts are booked out once, the product in.</summary>
    <Fact>
    Public Sub SetStateFinishedBooksPartsOnce()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lProductID As Integer = glNewProduct(oClientInfo, 8)
        Dim lPartID As Integer = glNewProduct(oClientInfo, 1)
        ' The product and the part get the same warehouse settings (2, 1). The stock checks below
        ' read warehouse 1 for the part and warehouse 2 for the product.
        gSetWarehouses(oClientInfo, lProductID, 2, 1)
        gSetWarehouses(oClientInfo, lPartID, 2, 1)
        ' 2 products at 3 parts each need 6 parts.
        Dim lPPSOrderID As Integer = PPSOrderFunctions.glCreatePPSOrder(oClientInfo, glNewBOM(oClientInfo, lProductID, lPartID, 3D), 2D, "Stk")

        ' The states run in this order in separate process calls. Both the production step (3) and
        ' the finished step (5) are run, which is how a double booking of parts would show up.
        For Each lState As Integer In New Integer() {2, 3, 5}
            Assert.True(mbRun(oClientInfo, "ProcessPPSSetState", "<Params><State>" & lState & "</State><ChangeAction>0</ChangeAction><PPSOrderIDs>" & lPPSOrderID & "</PPSOrderIDs></Params>"), oClientInfo.oErrors.sErrText)
        Next

        ' State5 holds the whole quantity of 2 once finished.
        Assert.Equal(2D, gcPPSValue(oClientInfo, "SELECT State5 FROM tdPPSOrderStates WHERE PPSOrderID=@p0", lPPSOrderID))
        ' The part had no stock before, so booking out 2 × 3 exactly once leaves -6; booking it at
        ' both steps would give -12.
        Assert.Equal(-6D, gcStock(oClientInfo, lPartID, 1))
        ' The finished 2 products are booked into warehouse 2.
        Assert.Equal(2D, gcStock(oClientInfo, lProductID, 2))
    End Sub

    <Fact>
    Public Sub BatchPrintQueuesReports()
        Dim oClientInfo As ClientInfo = moCore.goNewClientInfo()
        Dim lPPSOrderID As Integer = mlNewOrder(oClientInfo, 4D)
        Dim lReportID As Integer = RecordID.glGetNextRecordID(oClientInfo, "tdCustomReports")
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tdCustomReports (ReportID, ReportDesc, FormID) VALUES (@p0, 'Laufkarte', 7)", PublicEnums.glDataSourceCustomer, lReportID)
        ' Registers the report for print variant 1 and keeps its ID so the Finally block can
        ' remove it.
        Dim lVariantReportID As Integer = PPSOrderPrintFunctions.glAddPrintVariantReport(oClientInfo, 1, lReportID)
        PPSOrderEditFunctions.gbSetQuantity(oClientInfo, lPPSOrderID, 0, 0, 0, 2D)
        Try
            Assert.True(mbRun(oClientInfo, "ProcessPPSSetBatchPrint", "<Params><PPSOrderIDs>" & lPPSOrderID & "</PPSOrderIDs></Params>"), oClientInfo.oErrors.sErrText)

            ' The highest print job ID for this order is taken as the job this run created.
            Dim lPPSPrintJobID As Integer = CInt(gcPPSValue(oClientInfo, "SELECT MAX(PPSPrintJobID) FROM tdPPSPrintJobPositions WHERE PPSOrderID=@p0", lPPSOrderID))
            Assert.Equal(6D, gcPPSValue(oClientInfo, "SELECT SUM(BaseQuantity) FROM tdPPSPrintJobPositions WHERE PPSPrintJobID=@p0", lPPSPrintJobID))
            ' The queued batch row is found by the order ID inside its Parameter XML.
            Dim sParameter As String = CStr(gvPPSValue(oClientInfo, "SELECT Parameter FROM tsPrintBatch WHERE Parameter LIKE @p0", "%<PPSOrderID>" & lPPSOrderID & "</PPSOrderID>%"))
            ' The parameter holds report, order and print job IDs next to each other, in this
            ' sequence.
            Assert.Contains("<RecordID>" & lReportID & "</RecordID><PPSOrderID>" & lPPSOrderID & "</PPSOrderID><PPSPrintJobID>" & lPPSPrintJobID & "</PPSPrintJobID>", sParameter)
            ' BatchDataDesc carries the order's number, read back from tdPPSOrders, and is
            ' followed by the report's FormID.
            Assert.Contains("<BatchDataDesc>" & CStr(gvPPSValue(oClientInfo, "SELECT PPSOrderNumber FROM tdPPSOrders WHERE PPSOrderID=@p0", lPPSOrderID)) & "</BatchDataDesc><FormID>7</FormID>", sParameter)
        Finally
            ' Runs even when an assertion fails, so the variant report does not remain for other
            ' tests sharing the core data.
            PPSOrderPrintFunctions.gbDeletePrintVariantReport(oClientInfo, lVariantReportID)
        End Try
    End Sub

End Class
