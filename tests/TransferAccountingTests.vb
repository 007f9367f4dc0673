Imports System.IO
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.BusinessTasks.OpenItems.TransferAccounting
Imports Xunit

' Part 011: transfers to the accounting program (its stand-in wfTransferAccountingStub, the application
' of division 1) as library calls. Rows use keys 1100-1999.
<Collection("Core")>
Public Class TransferAccountingTests
    ''' <summary>
    ''' Fixture shared by the "Core" collection; it supplies the data folder and a client for
    ''' division 0.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture
    ''' <summary>
    ''' Admin session in division 1, built anew in each test's constructor.
    ''' </summary>
    Private ReadOnly moCI As ClientInfo
    ''' <summary>
    ''' Shared across instances so the store setting row is inserted once per process; the flag is
    ''' read and set under the type lock.
    ''' </summary>
    Private Shared mbSetUp As Boolean

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
        moCI = Tools.goLoginUser(CoreFixture.gsAdminUser, CoreFixture.gsAdminPassword, CoreFixture.gsCustomerDatabase, "dorrador", 1, Date.MinValue, 0)
        SyncLock GetType(TransferAccountingTests)
            If Not mbSetUp Then
                ' The division 1 store folder is data folder\ledger, where the tests later read
                ' ledger1.xml; inserting it only once keeps a single setting row.
                mExec("INSERT INTO tdTransferAccountingSettings (Setting, DivisionNr, SettingValue) VALUES ('StubStoreFolder', 1, @p0)", Path.Combine(moCore.sDataFolder, "ledger"))
                mbSetUp = True
            End If
        End SyncLock
    End Sub

    Private Function mExec(ByVal sSQL As String, ByVal ParamArray avValues() As Object) As Integer
        Return DataParams.glParamExecute(moCI, sSQL, PublicEnums.glDataSourceCustomer, avValues)
    End Function

    ''' <summary>
    ''' Returns the first value of the query; the Null and NotNull checks below rely on it giving
    ''' Nothing when no row matches.
    ''' </summary>
    Private Function mvValue(ByVal sSQL As String, ByVal ParamArray avValues() As Object) As Object
        Return DataParams.gvntGetParamValue(moCI, sSQL, PublicEnums.glDataSourceCustomer, Nothing, avValues)
    End Function

    ' A customer (or supplier) with its address; the number is "N" & ID.
    Private Sub mAddPartner(ByVal sPartner As String, ByVal lID As Integer, ByVal sGroup As String)
        ' The address reuses the partner ID, so each partner gets its own address row keyed like
        ' the partner.
        mExec("INSERT INTO tdAddresses (AddressID, Matchcode, CreationDate) VALUES (@p0, @p1, @p2)", lID, "Partner " & lID, Date.Today)
        ' sPartner picks both the table and the column names, e.g. "Customer" gives tdCustomers
        ' with CustomerID, CustomerNumber and CustomerGroup, and number N1101 for ID 1101.
        mExec("INSERT INTO td" & sPartner & "s (" & sPartner & "ID, " & sPartner & "Number, " & sPartner & "Group, Division, AddressID, CreationDate) VALUES (@p0, @p1, @p2, 1, @p0, @p3)", lID, "N" & lID, sGroup, Date.Today)
    End Sub

    ' A sales order of lCustomerID and its open transfer row; returns the TransferID (= order ID).
    Private Function mlAddOrderTransfer(ByVal lOrderID As Integer, ByVal lCustomerID As Integer, ByVal dtLog As Date) As Integer
        ' The order number "A" & ID and the sum 119.5 EUR are what the open-item tests look for
        ' later.
        mExec("INSERT INTO tdSalesOrders (OrderID, OrderNumber, CustomerID, BookingDate, OrderSum, CurrUnit) VALUES (@p0, @p1, @p2, @p3, 119.5, 'EUR')", lOrderID, "A" & lOrderID, lCustomerID, dtLog)
        ' ItemType 1 is the sales side (purchase rows below use 2); status 0 is the state the
        ' tests read as not yet transferred, and TransferID and ItemID share @p0.
        mExec("INSERT INTO tdTransferAccounting (TransferID, ItemType, ItemID, DivisionNr, TransferStatus, LogDate) VALUES (@p0, 1, @p0, 1, 0, @p1)", lOrderID, dtLog)
        Return lOrderID
    End Function

    Private Function mlStatus(ByVal lTransferID As Integer) As Integer
        ' CInt throws if no transfer row exists for the ID.
        Return CInt(mvValue("SELECT TransferStatus FROM tdTransferAccounting WHERE TransferID=@p0", lTransferID))
    End Function

    <Fact>
    Public Sub CustomerListIsTransferredToTheProgram()
        mAddPartner("Customer", 1101, "TAList")
        mAddPartner("Customer", 1102, "TAList")

        ' Only the two customers added here use group TAList, so the filter selects exactly them.
        Dim sResult As String = BaseTransfer.gsGetCustomerList(moCI, "<Params><cboCustomerGroup>TAList</cboCustomerGroup></Params>")

        Assert.Equal("OK2;2", sResult)
        ' Division 1 writes to ledger1.xml; the account shown is "D" followed by the customer
        ' number.
        Dim sStore As String = File.ReadAllText(Path.Combine(moCore.sDataFolder, "ledger", "ledger1.xml"))
        Assert.Contains("<Customer ID=""1101"" Number=""N1101"" Account=""DN1101"" />", sStore)
        Assert.Contains("<Customer ID=""1102""", sStore)
        ' The transfer must also leave a LastCustDate setting for the division.
        Assert.NotNull(mvValue("SELECT SettingValue FROM tdTransferAccountingSettings WHERE Setting='LastCustDate' AND DivisionNr=1"))
    End Sub

    ' A customer that fails ahead of one that goes through is reported, not hidden behind "OK".
    <Fact>
    Public Sub CustomerTransferReportsAnEarlierFailure()
        ' Customer 1998 is never created, so its transfer fails before 1361 succeeds, and the
        ' result must still name 1998.
        mAddPartner("Customer", 1361, "")

        Dim sResult As String = BaseTransfer.gsTransferCustomers(moCI, "1998,1361")

        Assert.Contains("1998", sResult)
    End Sub

    <Fact>
    Public Sub SupplierListIsTransferredToTheProgram()
        mAddPartner("Supplier", 1211, "TAList")
        mAddPartner("Supplier", 1212, "TAOther")

        ' The number range covers both suppliers, but only 1211 is in group TAList; its account
        ' carries the prefix "K".
        Assert.Equal("OK2;1", BaseTransfer.gsGetSupplierList(moCI, "<Params><txtSupplierFromExt>N1211</txtSupplierFromExt><txtSupplierToExt>N1212</txtSupplierToExt><cboSupplierGroup>TAList</cboSupplierGroup></Params>"))
        Assert.Contains("<Supplier ID=""1211"" Number=""N1211"" Account=""KN1211"" />", File.ReadAllText(Path.Combine(moCore.sDataFolder, "ledger", "ledger1.xml")))
    End Sub

    <Theory>
    <InlineData("1201", "OK")>
    <InlineData("1202,1299", "Fehler beim Übertragen des Lieferanten 1299")>
    Public Sub SuppliersAreTransferred(ByVal sIDs As String, ByVal sExpected As String)
        For Each sID As String In sIDs.Split(","c)
            ' 1299 is left out on purpose, so the second case expects the error message naming it.
            If sID <> "1299" Then mAddPartner("Supplier", CInt(sID), "")
        Next

        Assert.StartsWith(sExpected, BaseTransfer.gsTransferSuppliers(moCI, sIDs))
    End Sub

    <Theory>
    <InlineData(1311, True, 1, "B")>
    <InlineData(1312, False, 2, "")>
    Public Sub ItemIsTransferredAndLogged(ByVal lID As Integer, ByVal bCustomerKnown As Boolean, ByVal lStatus As Integer, ByVal sExternalPrefix As String)
        mAddPartner("Customer", lID, "")
        ' Only the known case transfers the customer first; without it the item transfer fails.
        If bCustomerKnown Then BaseTransfer.gsTransferCustomers(moCI, CStr(lID))
        mlAddOrderTransfer(lID, lID, New Date(2030, 1, 5))

        ' Case 1311 succeeds (status 1, external ID starting "B"); case 1312 returns False with
        ' status 2.
        Assert.Equal(bCustomerKnown, BatchTransfer.gbTransferItem(moCI, lID, 0))

        Assert.Equal(lStatus, mlStatus(lID))
        Dim rs As Recordset = DataParams.grsGetParamRecordset(moCI, "SELECT TransferStatus, ErrorMessage, ExternalID FROM tdTransferAccountingBatchItems WHERE TransferID=@p0", PublicEnums.glDataSourceCustomer, lID)
        Assert.Equal(lStatus, rs("TransferStatus").lValue)
        ' An empty prefix matches any non-null ExternalID, so the failing case only checks that
        ' one was stored.
        Assert.StartsWith(sExternalPrefix, rs("ExternalID").sValue)
        ' The error text naming the missing customer appears only when the customer was not
        ' transferred.
        Assert.Equal(Not bCustomerKnown, rs("ErrorMessage").sValue.Contains("Debitor " & lID & " ist nicht angelegt"))
    End Sub

    <Fact>
    Public Sub BatchTransfersOpenItemsOfThePeriod()
        mAddPartner("Customer", 1321, "")
        BaseTransfer.gsTransferCustomers(moCI, "1321")
        mlAddOrderTransfer(1321, 1321, New Date(2031, 3, 1))
        mlAddOrderTransfer(1322, 1321, New Date(2031, 3, 2))

        ' Arguments are division 1, the March 2031 range, item type 1 and the description; both
        ' rows logged on 1 and 2 March fall inside it.
        Dim lBatchID As Integer = BatchTransfer.glTransferBatch(moCI, 1, New Date(2031, 3, 1), New Date(2031, 3, 31), 1, "März")

        Assert.NotEqual(0, lBatchID)
        Assert.Equal("März", CStr(mvValue("SELECT BatchDesc FROM tdTransferAccountingBatches WHERE BatchID=@p0", lBatchID)))
        Assert.Equal(2, CInt(mvValue("SELECT COUNT(*) FROM tdTransferAccountingBatchItems WHERE BatchID=@p0 AND TransferStatus=1", lBatchID)))
        ' The second row's status is updated in the main transfer table as well as in the batch
        ' items.
        Assert.Equal(1, mlStatus(1322))
    End Sub

    <Fact>
    Public Sub UndoResetsTransferAndCancelsPosting()
        mAddPartner("Customer", 1331, "")
        BaseTransfer.gsTransferCustomers(moCI, "1331")
        mlAddOrderTransfer(1331, 1331, New Date(2030, 2, 1))
        ' The item is transferred first so the undo has a posting to cancel.
        BatchTransfer.gbTransferItem(moCI, 1331, 0)

        Assert.True(BatchTransfer.gbUndoTransferItems(moCI, "1331"))

        Assert.Equal(0, mlStatus(1331))
        ' The batch item is kept and marked 3 instead of deleted, while the transfer row goes back
        ' to 0.
        Assert.Equal(3, CInt(mvValue("SELECT TransferStatus FROM tdTransferAccountingBatchItems WHERE TransferID=1331")))
        ' After the undo, the order number no longer appears among the open items returned for the
        ' customer.
        Assert.DoesNotContain("A1331", BatchTransfer.gsXmlGetCustomerOpenItems(moCI, 1331))
    End Sub

    <Fact>
    Public Sub OpenItemsOfCustomerComeFromTheProgram()
        mAddPartner("Customer", 1341, "")
        Assert.Equal("OK", BaseTransfer.gsTransferCustomers(moCI, "1341"))
        mlAddOrderTransfer(1341, 1341, New Date(2030, 3, 1))
        BatchTransfer.gbTransferItem(moCI, 1341, 0)

        Dim sXml As String = BatchTransfer.gsXmlGetCustomerOpenItems(moCI, 1341)
        ' The batch variant must return the same XML as the single call, and the batch has to be
        ' closed afterwards.
        Dim oBatch As dorrador.Sys.Tools.DynamicObject = BatchTransfer.goStartOpenItemsBatch(moCI)
        Assert.Equal(sXml, BatchTransfer.gsXmlGetCustomerOpenItemsBatch(moCI, oBatch, 1341))
        Assert.True(BatchTransfer.gbCloseOpenItemsBatch(moCI, oBatch))

        Assert.Contains("<OpenItem><Number>A1341</Number><InitialDate>2030-03-01</InitialDate>", sXml)
        ' The pattern accepts both 119.5 and 119.50.
        Assert.Matches("<SumInvoiced>119\.50?</SumInvoiced>", sXml)
    End Sub

    <Fact>
    Public Sub TaxKeyGridSavesInsertsAndDeletes()
        ' Grid rows are told apart by the suffixes _R0 and _R1; row 1 sends no txtTaxCode2.
        Assert.True(TaxKeysTaxCodes.gbUpdateTaxKeysTaxCodes(moCI, 7, "<Values><txtTaxKey_R0>3</txtTaxKey_R0><txtTaxCode_R0>V19</txtTaxCode_R0><txtTaxCode2_R0>X</txtTaxCode2_R0>" &
            "<txtTaxKey_R1>5</txtTaxKey_R1><txtTaxCode_R1>V7</txtTaxCode_R1></Values>"))
        Dim lID As Integer = CInt(mvValue("SELECT TaxRelationID FROM tdTaxKeysTaxCodes WHERE TaxAppType=7 AND TaxKey=3"))
        ' The second row has no TaxCode2 of its own: it stays empty.
        Assert.Equal("", CStr(mvValue("SELECT TaxCode2 FROM tdTaxKeysTaxCodes WHERE TaxAppType=7 AND TaxKey=5")))

        ' The second call sends only row 0 with its TaxRelationID and no key; afterwards one row
        ' of type 7 must remain.
        Assert.True(TaxKeysTaxCodes.gbUpdateTaxKeysTaxCodes(moCI, 7, "<Values><txtTaxRelationID_R0>" & lID & "</txtTaxRelationID_R0></Values>"))

        Assert.Equal(1, CInt(mvValue("SELECT COUNT(*) FROM tdTaxKeysTaxCodes WHERE TaxAppType=7")))
    End Sub

    <Fact>
    Public Sub TaxAccountGridSavesSalesSide()
        ' True selects the sales side, stored as SalesTax = -1; the key is sent both as the grid
        ' field and its Ext twin.
        Assert.True(TaxKeysTaxCodes.gbUpdateTaxAccounts(moCI, True, "<Values><txtTaxKey_R0>91</txtTaxKey_R0><txtTaxKey_R0Ext>91</txtTaxKey_R0Ext><txtTaxAccount_R0>1776</txtTaxAccount_R0></Values>"))

        Assert.Equal(1776, CInt(mvValue("SELECT TaxAccount FROM tdTaxAccounts WHERE SalesTax=-1 AND TaxKey=91")))
    End Sub

    ' Runs a server process as ie50/system/serverprocess.aspx does.
    Private Function msRunProcess(ByVal sClass As String, ByVal sParams As String) As String
        Dim sFullName As String = "dorrador.BusinessTasks.OpenItems.TransferAccounting." & sClass
        ' The class is created by name in the TransferAccounting namespace; the cast throws if it
        ' does not implement IServerProcess.
        Return dorrador.Web.ServerProcessPage.gsRunProcess(moCI, CType(dorrador.Sys.Tools.BasicFunctions.CreateObject("", sFullName), IServerProcess), sFullName, sParams, 0)
    End Function

    ' One page of a report as ie50/system/reporting/report.aspx shows it.
    Private Function msReport(ByVal sReport As String, ByVal sParams As String) As String
        ' The parameters are wrapped in DlgParams and only page 1 is rendered.
        Return dorrador.Web.ReportPage.gsRenderReport(moCI, dorrador.Web.ReportPage.goCreateReport(moCI, sReport), sReport, "<DlgParams>" & sParams & "</DlgParams>", 1)
    End Function

    <Fact>
    Public Sub ItemIsNotTransferredWhileAnotherSessionHoldsItsLock()
        mAddPartner("Customer", 1351, "")
        BaseTransfer.gsTransferCustomers(moCI, "1351")
        mlAddOrderTransfer(1351, 1351, New Date(2030, 4, 1))
        Dim oOther As ClientInfo = goDivisionClient()
        ' A record lock of type TransferAccounting keyed by the transfer ID as text, held by the
        ' other session rather than moCI.
        Assert.True(SysLocks.gbSetSysLock(oOther, wfEnumSysLockTypes.wfSysLockRecord, "TransferAccounting", "1351", ""))

        ' With the lock held elsewhere, the transfer is refused: the status stays 0 and no batch
        ' item is written.
        Assert.False(BatchTransfer.gbTransferItem(moCI, 1351, 0))

        Assert.Equal(0, mlStatus(1351))
        Assert.Null(mvValue("SELECT BatchItemID FROM tdTransferAccountingBatchItems WHERE TransferID=1351"))
        ' The lock is released at the end so later code can take it.
        SysLocks.gReleaseSysLock(oOther, "TransferAccounting", "1351")
    End Sub

    <Fact>
    Public Sub BatchProcessTransfersOpenRowsOfThePeriod()
        mAddPartner("Customer", 1401, "")
        BaseTransfer.gsTransferCustomers(moCI, "1401")
        mlAddOrderTransfer(1401, 1401, New Date(2032, 6, 3))
        mlAddOrderTransfer(1402, 1401, New Date(2032, 6, 4))

        ' Dates are sent as dd.MM.yyyy, the way the dialog posts them; both rows of June 2032 fall
        ' in the range.
        Dim sHtml As String = msRunProcess("BatchTransferProcess", "<Params><cboItemType>1</cboItemType><txtDateFrom>01.06.2032</txtDateFrom><txtDateTo>30.06.2032</txtDateTo><txtBatchDesc>Juni 2032</txtBatchDesc></Params>")

        ' data-ok="1" in the returned HTML is how the test recognises success.
        Assert.Contains("data-ok=""1""", sHtml)
        ' The batch is found by its description, so no other test may use 'Juni 2032'.
        Dim lBatchID As Integer = CInt(mvValue("SELECT BatchID FROM tdTransferAccountingBatches WHERE BatchDesc='Juni 2032'"))
        Assert.Equal(2, CInt(mvValue("SELECT COUNT(*) FROM tdTransferAccountingBatchItems WHERE BatchID=@p0 AND TransferStatus=1", lBatchID)))
        Assert.Equal(1, mlStatus(1402))
    End Sub

    <Theory>
    <InlineData("Customer", "ReadOpenItemsCust", 1411, "tdOpenItemsDebt")>
    <InlineData("Supplier", "ReadOpenItemsSupp", 1415, "tdOpenItemsCred")>
    Public Sub OpenItemsAreReadFromTheProgram(ByVal sPartner As String, ByVal sProcess As String, ByVal lID As Integer, ByVal sTable As String)
        mAddPartner(sPartner, lID, "")
        If sPartner = "Customer" Then
            BaseTransfer.gsTransferCustomers(moCI, CStr(lID))
            mlAddOrderTransfer(lID, lID, New Date(2030, 5, 2))
        Else
            BaseTransfer.gsTransferSuppliers(moCI, CStr(lID))
            mExec("INSERT INTO tdPurchaseOrders (OrderID, OrderNumber, SupplierID, BookingDate, OrderSum, CurrUnit) VALUES (@p0, @p1, @p0, @p2, 119.5, 'EUR')", lID, "A" & lID, New Date(2030, 5, 2))
            mExec("INSERT INTO tdTransferAccounting (TransferID, ItemType, ItemID, DivisionNr, TransferStatus, LogDate) VALUES (@p0, 2, @p0, 1, 0, @p1)", lID, New Date(2030, 5, 2))
        End If
        BatchTransfer.gbTransferItem(moCI, lID, 0)

        ' Using the same number as both ends of the range selects just this partner; field names
        ' follow sPartner, e.g. txtCustomerFromExt.
        Dim sHtml As String = msRunProcess(sProcess, "<Params><txt" & sPartner & "FromExt>N" & lID & "</txt" & sPartner & "FromExt><txt" & sPartner & "ToExt>N" & lID & "</txt" & sPartner & "ToExt></Params>")

        Assert.Contains("data-ok=""1""", sHtml)
        ' sTable names a table pair, e.g. tdOpenItemsDebtMain and tdOpenItemsDebtSub, joined on
        ' OpenItemID and filtered by order number and partner.
        Dim rs As Recordset = DataParams.grsGetParamRecordset(moCI, "SELECT m.SumInvoiced, m.InitialDate, s.Invoiced, s.DocumentNr FROM " & sTable & "Main m INNER JOIN " & sTable & "Sub s ON m.OpenItemID=s.OpenItemID WHERE m.OpenItemNr=@p0 AND m." & sPartner & "ID=@p1", PublicEnums.glDataSourceCustomer, "A" & lID, lID)
        Assert.Equal(119.5D, rs("SumInvoiced").cValue)
        Assert.Equal(New Date(2030, 5, 2), rs("InitialDate").dtValue)
        Assert.Equal(119.5D, rs("Invoiced").cValue)
        Assert.Equal("A" & lID, rs("DocumentNr").sValue)
    End Sub

    <Fact>
    Public Sub HandOverReportListsTheBatch()
        mAddPartner("Customer", 1421, "")
        BaseTransfer.gsTransferCustomers(moCI, "1421")
        mlAddOrderTransfer(1421, 1421, New Date(2034, 2, 1))
        ' Order 1422 points at customer 1499, which is never created, so the batch holds one
        ' processed item and one faulty item.
        mlAddOrderTransfer(1422, 1499, New Date(2034, 2, 2))
        Dim lBatchID As Integer = BatchTransfer.glTransferBatch(moCI, 1, New Date(2034, 2, 1), New Date(2034, 2, 28), 1, "Februar 2034")

        Dim sHtml As String = msReport("TransferAccountingBatch", "<txtBatchID>" & lBatchID & "</txtBatchID>")

        ' The report must show both items with their states, the error for 1499 and the batch
        ' description.
        For Each sPart As String In {"Übergabeprotokoll", "Belegnummer", "A1421", "Verarbeitet", "A1422", "Fehlerhaft", "Debitor 1499 ist nicht angelegt", "Übergabestapel: Februar 2034"}
            Assert.Contains(sPart, sHtml)
        Next
    End Sub

    <Fact>
    Public Sub OpenReportListsRowsNotYetPosted()
        mAddPartner("Customer", 1431, "")
        BaseTransfer.gsTransferCustomers(moCI, "1431")
        mlAddOrderTransfer(1431, 1431, New Date(2035, 1, 10))
        mlAddOrderTransfer(1432, 1431, New Date(2035, 1, 11))
        ' Only 1432 is transferred, so 1431 is the single row not yet posted.
        BatchTransfer.gbTransferItem(moCI, 1432, 0)

        ' Division 1 with the order number sorted descending; 1432 must be absent.
        Dim sHtml As String = msReport("TransferAccountingOpen", "<txtDateFrom>01.01.2035</txtDateFrom><txtDateTo>31.01.2035</txtDateTo><cboDivisionID>1</cboDivisionID><cboOrder>OrderNumber DESC</cboOrder>")

        Assert.Contains("Nicht verbuchte Belege", sHtml)
        Assert.Contains("A1431", sHtml)
        Assert.Contains("Hauptbetrieb", sHtml)
        Assert.DoesNotContain("A1432", sHtml)
    End Sub

    <Fact>
    Public Sub OpenReportListsRowsOfTheWebLoginsDivision()
        ' The row is logged for division 0 with no customer created, since the open report is only
        ' asked to list the order.
        mExec("INSERT INTO tdSalesOrders (OrderID, OrderNumber, CustomerID, BookingDate, OrderSum, CurrUnit) VALUES (1441, 'A1441', 1441, @p0, 10, 'EUR')", New Date(2036, 1, 10))
        mExec("INSERT INTO tdTransferAccounting (TransferID, ItemType, ItemID, DivisionNr, TransferStatus, LogDate) VALUES (1441, 1, 1441, 0, 0, @p0)", New Date(2036, 1, 10))
        Dim oWebCI As ClientInfo = moCore.oClientInfo   ' division 0, as the web login

        Dim sHtml As String = dorrador.Web.ReportPage.gsRenderReport(oWebCI, dorrador.Web.ReportPage.goCreateReport(oWebCI, "TransferAccountingOpen"), "TransferAccountingOpen",
                                                                     "<DlgParams><txtDateFrom>01.01.2036</txtDateFrom><txtDateTo>31.01.2036</txtDateTo><cboDivisionID>0</cboDivisionID></DlgParams>", 1)

        Assert.Contains("A1441", sHtml)
    End Sub
End Class
