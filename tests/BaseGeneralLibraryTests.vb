Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.Base.General
Imports Xunit

' Part 008: the base tools' library jobs, called with the client of the program's own login.
<Collection("Core")>
Public Class BaseGeneralLibraryTests
    ''' <summary>
    ''' The shared fixture of the "Core" collection. It supplies the client logged in as ADMIN,
    ''' which the history checks below rely on.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    ''' <summary>
    ''' Every test calls the library with the fixture's own client, so the user name and session
    ''' state are the same across these tests.
    ''' </summary>
    Private ReadOnly Property oCI As ClientInfo
        Get
            Return moCore.oClientInfo
        End Get
    End Property

    Private Function mvValue(ByVal sSQL As String, ByVal ParamArray avValues() As Object) As Object
        Return BaseGeneralEventTests.gvValue(oCI, sSQL, avValues)
    End Function

    ''' <summary>
    ''' Reuses the event tests' helper to execute a statement on the customer data source with
    ''' positional parameters.
    ''' </summary>
    Private Sub mExec(ByVal sSQL As String, ByVal ParamArray avValues() As Object)
        BaseGeneralEventTests.gExec(oCI, sSQL, avValues)
    End Sub

    ''' <summary>
    ''' Builds the posted-form XML the library's update methods read, from alternating field names
    ''' and values.
    ''' </summary>
    Private Shared Function msXml(ByVal ParamArray asPairs() As String) As String
        Return ProductSaveTests.gsXml(asPairs)
    End Function

    ' Prefix, length and check digit (Luhn) decide; the type must match the prefix.
    <Theory>
    <InlineData("4111111111111111", 2, True)>
    <InlineData("4111111111111112", 2, False)>
    <InlineData("4111111111111111", 3, False)>
    Public Sub CreditCardNumberCheck(ByVal sNumber As String, ByVal lType As Integer, ByVal bValid As Boolean)
        ' Luhn check for the first case: doubling every second digit from the right gives seven
        ' doubled 1s (14) plus the leading 4 doubled (8), and the other eight 1s add 8, for 30,
        ' which is a multiple of 10. A last digit of 2 makes 31, which fails. Type 3 fails on the
        ' prefix although the digits pass.
        Assert.Equal(bValid, CreditCards.gbCheckCreditCardNumber(oCI, sNumber, CType(lType, wfEnumCreditCardTypes)))
    End Sub

    <Fact>
    Public Sub QuantityFormulaNamesAndEvaluation()
        mExec("INSERT INTO tdQuantityFormulas (FormulaID, FormulaText) VALUES (8001, '[Laenge]*[Breite]+[Laenge]/2')")
        ' Parameter names come back in the order they first appear, each once, though Laenge
        ' occurs twice.
        Assert.Equal(New String() {"Laenge", "Breite"}, QuantityFormulas.gasGetParameterNames(oCI, 8001))
        ' Values are separated by ";" and matched by position to the names, with "." as the
        ' decimal point: 4*2.5 + 4/2 = 10 + 2 = 12.
        Assert.Equal(12D, QuantityFormulas.gcEvaluateFormula(oCI, 8001, "4;2.5"))
        ' A missing value counts as 0.
        Assert.Equal(2D, QuantityFormulas.gcEvaluateFormula(oCI, 8001, "4"))
    End Sub

    <Fact>
    Public Sub StockInAddsStockAndAveragesValuation()
        mExec("INSERT INTO tdProducts (ProductID, ProductNumber, Stock, ValuationPrice) VALUES (800101, 'P008-STOCK', 10, 4)")
        ' Row-indexed fields (_R0) carry one grid row: 10 more pieces of product 800101 valued at
        ' 6.
        Assert.True(StockInT.gbUpdateProductStock(oCI, msXml("txtProductID_R0", "800101", "txtStockIn_R0", "10", "txtValuation_R0", "6")))
        Assert.Equal(20D, CDec(mvValue("SELECT Stock FROM tdProducts WHERE ProductID=800101")))
        ' The new valuation price is the weighted average: (10 × 4 + 10 × 6) / 20 = 5.
        Assert.Equal(5D, CDec(mvValue("SELECT ValuationPrice FROM tdProducts WHERE ProductID=800101")))
    End Sub

    <Fact>
    Public Sub ProductProductsGridReplacesRelations()
        ' Of the two posted rows, the second names the main product 800201 itself, and only one
        ' relation is left afterwards.
        Assert.True(ProductProductsT.gbUpdateProductProducts(oCI, 800201, msXml("txtProductID_R0", "800202", "cboRelationType_R0", "1", "txtProductID_R1", "800201", "cboRelationType_R1", "1")))
        Assert.Equal(1, CInt(mvValue("SELECT COUNT(*) FROM tdProductProducts WHERE MainProductID=800201")))
        ' The Orig fields name the stored row (800202, type 1) to change. It becomes (800203, type
        ' 2), and the count stays 1, so the row was replaced rather than added.
        Assert.True(ProductProductsT.gbUpdateProductProducts(oCI, 800201, msXml("txtProductIDOrig_R0", "800202", "txtRelationTypeOrig_R0", "1", "txtProductID_R0", "800203", "cboRelationType_R0", "2")))
        Assert.Equal(800203, CInt(mvValue("SELECT SubProductID FROM tdProductProducts WHERE MainProductID=800201 AND RelationType=2")))
        Assert.Equal(1, CInt(mvValue("SELECT COUNT(*) FROM tdProductProducts WHERE MainProductID=800201")))
        ' Two rows that swap their products keep both relations.
        Assert.True(ProductProductsT.gbUpdateProductProducts(oCI, 800201, msXml("txtProductID_R0", "800202", "cboRelationType_R0", "2")))
        ' Each row names its stored original and the other row's product, so the two products
        ' trade places within one save.
        Assert.True(ProductProductsT.gbUpdateProductProducts(oCI, 800201, msXml("txtProductIDOrig_R0", "800202", "txtRelationTypeOrig_R0", "2", "txtProductID_R0", "800203", "cboRelationType_R0", "2",
                                                                                 "txtProductIDOrig_R1", "800203", "txtRelationTypeOrig_R1", "2", "txtProductID_R1", "800202", "cboRelationType_R1", "2")))
        Assert.Equal(2, CInt(mvValue("SELECT COUNT(*) FROM tdProductProducts WHERE MainProductID=800201")))
    End Sub

    <Fact>
    Public Sub BaseToolsRecordAndSearchHistory()
        ' Reading the same ID twice tests reordering: after 11, 12, 11, 13 the list runs 11, then
        ' 12,11, then 11,12, then 13,11,12.
        For Each sID As String In {"11", "12", "11", "13"}
            Assert.True(BaseTools.gbUpdateEntityRecordHistory(oCI, "Addresses", sID, False))
        Next
        ' The history is a comma list, newest first, with a repeated ID moved to the front instead
        ' of added again.
        Assert.Equal("13,11,12", mvValue("SELECT RecordHistory FROM tsEntityRecordHistory WHERE EntityName='Addresses' AND UserName='ADMIN'"))
        Dim sSearch As String = "<Search><And>-1</And><View1>Mei</View1></Search>"
        Assert.True(BaseTools.gbUpdateEntitySearchHistory(oCI, "Addresses", sSearch))
        Assert.True(BaseTools.gbUpdateEntitySearchHistory(oCI, "Addresses", sSearch))
        ' Saving an identical search clause twice leaves a single history row.
        Assert.Equal(1, CInt(mvValue("SELECT COUNT(*) FROM tsEntitySearchHistory WHERE EntityName='Addresses' AND SearchClause=@p0", sSearch)))
    End Sub

    ' A view's search text becomes a clause on its field; a view that does not exist gives none.
    <Theory>
    <InlineData(1, "Mei*er", "(Matchcode LIKE 'Mei%er%')")>
    <InlineData(2, "O'Hara", "(City LIKE 'O''Hara%')")>
    <InlineData(9, "Mei", "")>
    Public Sub BaseToolsSearchClause(ByVal lView As Integer, ByVal sSearch As String, ByVal sClause As String)
        ' View 1 searches Matchcode and view 2 searches City. A "*" becomes "%" and a "%" is
        ' appended. A quote is doubled for SQL. A view number with no view gives an empty clause.
        Assert.Equal(sClause, BaseTools.gsGetSearchClause(oCI, "Addresses", lView, sSearch))
    End Sub

    <Fact>
    Public Sub GroupTreesInsertAndDelete()
        ' The three groups start without a tree code, so the codes read below come only from the
        ' inserts.
        mExec("INSERT INTO tdProductGroups (ProductGroupName, ProductGroupTree) VALUES ('A', NULL)")
        mExec("INSERT INTO tdProductGroups (ProductGroupName, ProductGroupTree) VALUES ('B', NULL)")
        mExec("INSERT INTO tdProductGroups (ProductGroupName, ProductGroupTree) VALUES ('C', NULL)")
        Dim sError As String = ""
        ' The first insert has no parent name, so A becomes the first top-level node.
        Assert.True(GroupTreesT.gbInsertGroupTree(oCI, "ProductGroups", "", "A", 2, sError))
        Assert.True(GroupTreesT.gbInsertGroupTree(oCI, "ProductGroups", "A", "B", 2, sError))
        Assert.True(GroupTreesT.gbInsertGroupTree(oCI, "ProductGroups", "A", "C", 3, sError))
        ' The read order is A, C, B. Mode 2 put B beside A as 0002., and mode 3 put C under A as
        ' 0001.0001. Each level is a four-digit segment ending in a dot.
        Assert.Equal("0001.|0001.0001.|0002.", String.Join("|", New String() {CStr(mvValue("SELECT ProductGroupTree FROM tdProductGroups WHERE ProductGroupName='A'")),
            CStr(mvValue("SELECT ProductGroupTree FROM tdProductGroups WHERE ProductGroupName='C'")), CStr(mvValue("SELECT ProductGroupTree FROM tdProductGroups WHERE ProductGroupName='B'"))}))
        ' Deleting A from the tree clears the code of A and of its child C, so two groups end up
        ' without a tree code.
        Assert.True(GroupTreesT.gbDeleteGroupTree(oCI, "ProductGroups", "A", sError))
        Assert.Equal(2, CInt(mvValue("SELECT COUNT(*) FROM tdProductGroups WHERE ProductGroupTree IS NULL")))
    End Sub

    <Fact>
    Public Sub DoubleCheckFindsDuplicatesAndCombinesAddresses()
        mExec("INSERT INTO tdAddresses (AddressID, AddressNumber, Matchcode, Name1, PostalCode, Email) VALUES (800301, 'A-1', 'MUELLER', 'Müller GmbH', '80331', 'info@mueller.example')")
        mExec("INSERT INTO tdAddresses (AddressID, AddressNumber, Matchcode, Name1, PostalCode, Email) VALUES (800302, 'A-2', 'MUELLER2', 'Müller GmbH', '80331', '')")
        mExec("INSERT INTO tdContacts (ContactID, AddressID, ContactName) VALUES (800303, 800302, 'Herr Müller')")
        mExec("INSERT INTO tdAttributeValues (EntityID, RecordID, attr_Color) VALUES (1000, 800301, NULL)")
        mExec("INSERT INTO tdAttributeValues (EntityID, RecordID, attr_Color) VALUES (1000, 800302, 'blau')")
        ' The dynamic object carries the field values the duplicate check compares: the name and
        ' the postal code shared by both seeded addresses.
        Dim oDyn As New DynamicObject
        oDyn.Prop("Name1") = "Müller GmbH"
        oDyn.Prop("PostalCode") = "80331"
        Dim sIDs As String = ""
        ' The IDs of the matching records are returned through sIDs as a semicolon-separated list.
        Assert.True(DoubleCheck.gbDoubleCheck(oCI, 1000, oDyn, sIDs))
        Assert.Equal("800301;800302", sIDs)
        ' Merges the second address into the first. The checks below trace each effect: the
        ' contact moves, the source address is deleted, the merge is journaled with the source
        ' number, and attribute values are carried over.
        Assert.True(DoubleCheck.gbCombineAddresses(oCI, 800301, 800302))
        Assert.Equal(800301, CInt(mvValue("SELECT AddressID FROM tdContacts WHERE ContactID=800303")))
        Assert.Equal(0, CInt(mvValue("SELECT COUNT(*) FROM tdAddresses WHERE AddressID=800302")))
        Assert.Equal("A-2", mvValue("SELECT SubAddressNumber FROM tdDoubleAddressCombineJournal WHERE TargetAddressID=800301"))
        ' The target's NULL attribute is filled from the merged address, and the merged address's
        ' attribute row is removed.
        Assert.Equal("blau", mvValue("SELECT attr_Color FROM tdAttributeValues WHERE EntityID=1000 AND RecordID=800301"))
        Assert.Equal(0, CInt(mvValue("SELECT COUNT(*) FROM tdAttributeValues WHERE EntityID=1000 AND RecordID=800302")))
    End Sub

    <Fact>
    Public Sub CustomerCopyMakesNewAddressAndCustomer()
        mExec("INSERT INTO tdAddresses (AddressID, AddressERPID, Matchcode, Name1) VALUES (800401, 'ERP-7', 'VORLAGE', 'Vorlage Webshop')")
        mExec("INSERT INTO tdCustomers (CustomerID, AddressID, CustomerERPID) VALUES (800402, 800401, 'K-7')")
        ' The copy returns the new customer ID, or 0 when nothing was created.
        Dim lNew As Integer = CustomerServicesT.glCopyCustomer(oCI, 800402)
        Assert.NotEqual(0, lNew)
        ' The new customer has no ERP ID, and ADMIN is its creating user, from the client that
        ' made the copy.
        Dim lAddress As Integer = CInt(mvValue("SELECT AddressID FROM tdCustomers WHERE CustomerID=@p0 AND CustomerERPID IS NULL AND CreationUser='ADMIN'", lNew))
        Assert.NotEqual(800401, lAddress)
        ' The address is copied as a new row with the template's name but without its ERP ID.
        Assert.Equal("Vorlage Webshop", mvValue("SELECT Name1 FROM tdAddresses WHERE AddressID=@p0 AND AddressERPID IS NULL", lAddress))
    End Sub

    <Fact>
    Public Sub OrderTextsAndBankDataSaved()
        ' The digit after the field name is the order type: order type 1 gets header 3 and footer
        ' 4, and order type 2 gets only footer 5.
        Assert.True(UpdateBaseDataT.gbUpdateOrderTexts(oCI, msXml("cboHead_1", "3", "cboFoot_1", "4", "cboFoot_2", "5")))
        Assert.Equal(4, CInt(mvValue("SELECT FooterText FROM tdOrderTextDefaults WHERE OrderType=1 AND IsSales=-1 AND HeaderText='3'")))
        ' No header was posted for order type 2, so its header text is stored as NULL.
        Assert.Equal(1, CInt(mvValue("SELECT COUNT(*) FROM tdOrderTextDefaults WHERE OrderType=2 AND IsSales=-1 AND HeaderText IS NULL")))
        ' A grid row without a BankDataID is inserted as new bank data, and the change log gets an
        ' 'N' entry for the Bank field.
        Assert.True(UpdateBaseDataT.gbUpdateCustomerBankData(oCI, 800501, msXml("txtBank_R0", "Sparkasse", "txtBankIBAN_R0", "DE02120300000000202051", "chkDefaultBank_R0", "True")))
        Dim lBankDataID As Integer = CInt(mvValue("SELECT BankDataID FROM tdBankData WHERE CustomerID=800501 AND Bank='Sparkasse'"))
        Assert.Equal(1, CInt(mvValue("SELECT COUNT(*) FROM tdChangeLog WHERE EntityName='Customers' AND RecordID='800501' AND ChangeType='N' AND FieldName='Bank'")))
        ' Posting the stored BankDataID turns the row into an update, logged as a 'C' change with
        ' the old and the new bank names.
        Assert.True(UpdateBaseDataT.gbUpdateCustomerBankData(oCI, 800501, msXml("txtBankDataID_R0", CStr(lBankDataID), "txtBank_R0", "Volksbank", "txtBankIBAN_R0", "DE02120300000000202051")))
        Assert.Equal("Sparkasse", mvValue("SELECT OldValue FROM tdChangeLog WHERE RecordID='800501' AND ChangeType='C' AND FieldName='Bank' AND NewValue='Volksbank'"))
    End Sub

    <Fact>
    Public Sub ProductListKeptInDatabaseAndSession()
        Dim oList As New ProductLists
        ' Loads, or starts, the product list bound to record 800601 of entity 1000.
        Assert.True(oList.gbLoad(oCI, 0, 0, 800601, 1000))
        ' Setting the entity and record on the member object ties the list saved below to that
        ' record.
        oList.oMember.Prop("EntityID") = 1000
        oList.oMember.Prop("EntityRecordID") = 800601
        ' The second argument is part of each position's key, as in Position_12_0 and
        ' Position_21_3 below.
        oList.gbAddProduct(oCI, 11, 0)
        oList.gbAddProduct(oCI, 12, 0)
        Assert.True(oList.gbSave(oCI))
        Dim oLoaded As New ProductLists
        oLoaded.gbLoad(oCI, 0, 0, 800601, 1000)
        Assert.True(oLoaded.oMember.bPropExists("Position_12_0"))
        ' Both added products are stored as position rows under the list's ProductListID.
        Assert.Equal(2, CInt(mvValue("SELECT COUNT(*) FROM tdProductListPosistions WHERE ProductListID=@p0", oLoaded.oMember.lProp("ProductListID"))))
        ' Without a record the list lives in the session.
        Dim oSession As New ProductLists
        ' Loading without a record keeps the list in the session rather than in the database.
        oSession.gbLoad(oCI, 0)
        oSession.gbAddProduct(oCI, 21, 3)
        Assert.True(oSession.gbSave(oCI))
        Dim oSession2 As New ProductLists
        oSession2.gbLoad(oCI, 0)
        ' A second list object loaded the same way sees the position saved by the first, keyed by
        ' product 21 and the value 3.
        Assert.True(oSession2.oMember.bPropExists("Position_21_3"))
    End Sub

    <Fact>
    Public Sub ProductCombinationStockAvailabilityAndPrice()
        ' Clears the combination flag on every product type so that only type 8 from the next line
        ' counts as a set.
        mExec("UPDATE tdProductTypes SET IsCombination=0")
        mExec("INSERT INTO tdProductTypes (ProductTypeID, ProductTypeDesc, IsStock, IsCombination) VALUES (8, 'Set', 0, -1)")
        mExec("INSERT INTO tdProducts (ProductID, ProductNumber, ProductType, DivisionDependency, VariantPrices) VALUES (800700, 'P008-SET', 8, 0, 0)")
        mExec("INSERT INTO tdProducts (ProductID, ProductNumber, ProductType, DivisionDependency, VariantPrices) VALUES (800701, 'P008-SUB1', 1, 0, 0)")
        mExec("INSERT INTO tdProducts (ProductID, ProductNumber, ProductType, DivisionDependency, VariantPrices) VALUES (800702, 'P008-SUB2', 1, 0, 0)")
        mExec("INSERT INTO tdProductCombinations (MainProductID, SubProductID, Quantity, VariantID) VALUES (800700, 800701, 2, 0)")
        mExec("INSERT INTO tdProductCombinations (MainProductID, SubProductID, Quantity, VariantID) VALUES (800700, 800702, 1, 0)")
        mExec("INSERT INTO tdProductStockInfo (ProductID, DivisionNr, VariantID, Stock) VALUES (800701, 0, 0, 9)")
        mExec("INSERT INTO tdProductStockInfo (ProductID, DivisionNr, VariantID, Stock) VALUES (800702, 0, 0, 7)")
        mExec("INSERT INTO tdPriceListProducts (PriceID, PricelistID, ProductID, Quantity, Price, PriceUnit, VariantID) VALUES (800703, 1, 800701, 0, 10, 1, 0)")
        mExec("INSERT INTO tdPriceListProducts (PriceID, PricelistID, ProductID, Quantity, Price, PriceUnit, VariantID) VALUES (800704, 1, 800702, 0, 5, 1, 0)")
        ' Set 800700 needs 2 of 800701 (stock 9) and 1 of 800702 (stock 7): min(9 \ 2, 7 \ 1) =
        ' min(4, 7) = 4.
        Assert.Equal(4, ProductCombination.glProductCombinationStock(oCI, 800700))
        ' Planned demand of 5 for 800702 today lowers that part's available quantity from 7 to 2.
        mExec("INSERT INTO tdProductPlanning (ProductID, VariantID, Quantity, planningtype, DeliveryDate) VALUES (800702, 0, 5, 0, @p0)", Date.Today)
        ' Available sets: min(9 \ 2, 2 \ 1) = min(4, 2) = 2.
        Assert.Equal(2, ProductCombination.glProductCombinationAvailable(oCI, 800700, "", "*"))
        ' The price is summed from the parts: 2 × 10 + 1 × 5 = 25.
        Assert.Equal(25D, ProductCombination.gcProductCombinationPrice(oCI, 800700, 1))
        ' A set that needs two of that set, and lists a part with quantity 0.
        mExec("INSERT INTO tdProducts (ProductID, ProductNumber, ProductType, DivisionDependency, VariantPrices) VALUES (800705, 'P008-SET2', 8, 0, 0)")
        mExec("INSERT INTO tdProductCombinations (MainProductID, SubProductID, Quantity, VariantID) VALUES (800705, 800700, 2, 0)")
        mExec("INSERT INTO tdProductCombinations (MainProductID, SubProductID, Quantity, VariantID) VALUES (800705, 800702, 0, 0)")
        mExec("INSERT INTO tdProductStockInfo (ProductID, DivisionNr, VariantID, Stock) VALUES (800700, 0, 0, 0)")
        mExec("INSERT INTO tdPriceListProducts (PriceID, PricelistID, ProductID, Quantity, Price, PriceUnit, VariantID) VALUES (800706, 1, 800700, 0, 0, 1, 0)")
        ' The nested set's own stock row (0) is not used. Its combination stock of 4 gives 4 \ 2 =
        ' 2, and the quantity-0 part does not limit the result.
        Assert.Equal(2, ProductCombination.glProductCombinationStock(oCI, 800705))
        ' The nested set has 2 available, so 2 \ 2 = 1 of the outer set.
        Assert.Equal(1, ProductCombination.glProductCombinationAvailable(oCI, 800705, "", "*"))
        ' The nested set's list price of 0 is not used either: 2 × 25 = 50, and the quantity-0
        ' part adds nothing.
        Assert.Equal(50D, ProductCombination.gcProductCombinationPrice(oCI, 800705, 1))
    End Sub

    <Fact>
    Public Sub NewTasksSinceLastLogin()
        ' The creation time lies a minute in the future, so the task counts as new whenever the
        ' last login happened.
        mExec("INSERT INTO tsTasks (TaskID, TaskDesc, UserName, TaskType, TaskDone, CreationDate) VALUES (800801, 'Rückruf', 'ADMIN', 1, 0, @p0)", Date.Now.AddMinutes(1))
        Assert.True(TaskTools.gbNewTasksAvail(oCI))
        ' At least one, since other open tasks in the shared database may count too.
        Assert.True(TaskTools.glNewTasksAvail(oCI) >= 1)
    End Sub

    <Fact>
    Public Sub DoubleAddressAnalysisFromTheServerProcessPage()
        mExec("INSERT INTO tdAddresses (AddressID, AddressNumber, Matchcode, Name1, PostalCode, Email) VALUES (801001, 'DA-1', 'SCHMIDT', 'Schmidt KG', '10115', 'a@schmidt.example')")
        mExec("INSERT INTO tdAddresses (AddressID, AddressNumber, Matchcode, Name1, PostalCode, Email) VALUES (801002, 'DA-2', 'SCHMIDT2', 'Schmidt KG', '10115', '')")
        mExec("INSERT INTO tdAddresses (AddressID, AddressNumber, Matchcode, Name1, PostalCode, Email) VALUES (801003, 'DA-3', 'WEBER', 'Weber AG', '20095', 'info@weber.example')")
        ' The server process page creates and runs the analysis for the number range DA-1 to DA-9
        ' and returns the page it renders.
        Dim sPage As String = dorrador.Web.ServerProcessPage.gsRunProcess(oCI, New DoubleAddressAnalysis(), "dorrador.BusinessTasks.Base.General.DoubleAddressAnalysis",
                                                                           msXml("txtNumberFromExt", "DA-1", "txtNumberToExt", "DA-9"), 2)
        ' The rendered page marks a successful run with data-ok="1".
        Assert.Contains("data-ok=""1""", sPage)
        Assert.Equal(2, CInt(mvValue("SELECT COUNT(*) FROM tdDoubleAddressAnalysis")))
        ' The two addresses that share name and postal code are paired, with the lower ID as the
        ' main address.
        Assert.Equal(801002, CInt(mvValue("SELECT SubAddressID FROM tdDoubleAddressAnalysis WHERE MainAddressID=801001")))
    End Sub

End Class
