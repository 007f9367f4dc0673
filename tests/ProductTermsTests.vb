Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.Base.General
Imports Xunit

' Part 008: the grids of a product's customer, project and supplier terms.
<Collection("Core")>
Public Class ProductTermsTests
    ''' <summary>
    ''' The collection fixture that xUnit hands to every test in the "Core" collection; most tests
    ''' here work through its oClientInfo, while the dialog-failure tests take their own client from
    ''' goNewClientInfo.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    ''' <summary>
    ''' Reads one value through the fixture's client by passing the SQL and any parameter values
    ''' straight on to BaseGeneralEventTests.gvValue; the result is untyped, so callers wrap it in
    ''' CDec or CInt before comparing.
    ''' </summary>
    Private Function mvValue(ByVal sSQL As String, ByVal ParamArray avValues() As Object) As Object
        Return BaseGeneralEventTests.gvValue(moCore.oClientInfo, sSQL, avValues)
    End Function

    <Fact>
    Public Sub ProductCustomersGridSavesTermsPricesAndDiscounts()
        ' The _R0 suffix marks row 0 of the grid; txtXmlDetailValues_R0 carries a nested DlgParams
        ' document whose txtName1 is expected to land in the Name1 column of the customer row.
        Dim sXml As String = "<DlgParams><txtCustomerID_R0>801</txtCustomerID_R0><txtPrice_R0>12.5</txtPrice_R0><txtDiscount_R0>3</txtDiscount_R0>" &
            "<txtReferenceNumber_R0>KD-801</txtReferenceNumber_R0><txtXmlDetailValues_R0><DlgParams><txtName1>Spezialschraube</txtName1></DlgParams></txtXmlDetailValues_R0></DlgParams>"
        Assert.True(ProductCustomersT.gbUpdateProductCustomers(moCore.oClientInfo, 800901, sXml))
        Assert.Equal("Spezialschraube", mvValue("SELECT Name1 FROM tdProductCustomers WHERE ProductID=800901 AND CustomerID=801 AND ReferenceNumber='KD-801'"))
        ' A price given on the row itself, with no quantity, is expected as the Quantity=0 row of
        ' tdProductCustomerPrices; the discount check below applies the same rule to
        ' tdProductCustomerDiscounts.
        Assert.Equal(12.5D, CDec(mvValue("SELECT Price FROM tdProductCustomerPrices WHERE ProductID=800901 AND CustomerID=801 AND Quantity=0")))
        Assert.Equal(3D, CDec(mvValue("SELECT Discount FROM tdProductCustomerDiscounts WHERE ProductID=800901 AND CustomerID=801 AND Quantity=0")))
        ' Clearing the row removes the customer's terms.
        Assert.True(ProductCustomersT.gbUpdateProductCustomers(moCore.oClientInfo, 800901, "<DlgParams><txtCustomerIDOrig_R0>801</txtCustomerIDOrig_R0><txtCustomerID_R0>0</txtCustomerID_R0></DlgParams>"))
        ' txtCustomerIDOrig_R0 names the saved customer while txtCustomerID_R0 of 0 clears it; the
        ' count covers the whole product, so any price row left for 800901 fails it.
        Assert.Equal(0, CInt(mvValue("SELECT COUNT(*) FROM tdProductCustomerPrices WHERE ProductID=800901")))
    End Sub

    <Fact>
    Public Sub ProjectProductsGridSavesPrices()
        ' This grid belongs to project 802 and each row names a product, the reverse of the
        ' customer grid, where the product is the owner and the row names a customer.
        Assert.True(ProductProjectsT.gbUpdateProjectProducts(moCore.oClientInfo, 802, "<DlgParams><txtProductID_R0>800902</txtProductID_R0><txtPrice_R0>8</txtPrice_R0><txtReferenceNumber_R0>PR-1</txtReferenceNumber_R0></DlgParams>"))
        Assert.Equal("PR-1", mvValue("SELECT ReferenceNumber FROM tdProductProjects WHERE ProjectID=802 AND ProductID=800902"))
        Assert.Equal(8D, CDec(mvValue("SELECT Price FROM tdProductProjectPrices WHERE ProjectID=802 AND ProductID=800902")))
    End Sub

    <Fact>
    Public Sub ProductSuppliersGridAndDialogSaveSupplierTerms()
        Dim oCI As ClientInfo = moCore.oClientInfo
        ' Product 800903 is inserted directly with a number and base unit before its supplier
        ' terms are saved; the other grid tests here save terms without inserting a product row.
        DataParams.glParamExecute(oCI, "INSERT INTO tdProducts (ProductID, ProductNumber, BaseUnit) VALUES (800903, 'P008-SUP', 'Stk')", PublicEnums.glDataSourceCustomer)
        Assert.True(ProductSuppliersT.gbUpdateProductSuppliers(oCI, 800903, "<DlgParams><txtSupplierID_R0>803</txtSupplierID_R0><txtPrice_R0>4.5</txtPrice_R0><txtProductPurchaseNumber_R0>L-77</txtProductPurchaseNumber_R0></DlgParams>"))
        Assert.Equal("L-77", mvValue("SELECT ProductPurchaseNumber FROM tdProductSuppliers WHERE ProductID=800903 AND SupplierID=803"))
        ' Unlike customers and projects, a supplier's base price is read from tdProductSuppliers
        ' itself rather than from a separate price table.
        Assert.Equal(4.5D, CDec(mvValue("SELECT Price FROM tdProductSuppliers WHERE ProductID=800903 AND SupplierID=803")))
        ' The single dialog updates the pair through tableproductsuppliers.xml below the application path.
        oCI.sAppPath = ProductSaveTests.gsWebPath()
        ' The dialog uses field names without a row suffix and carries the product ID as a field;
        ' the query below filters on Price=5.25, so it passes only if the dialog replaced the 4.5
        ' from the grid on the same pair.
        Assert.True(ProductSuppliersT.gbUpdateProductSupplier(oCI, "<DlgParams><txtSupplierID>803</txtSupplierID><txtProductID>800903</txtProductID><txtPrice>5.25</txtPrice><txtProcurementTime>14</txtProcurementTime></DlgParams>"))
        Assert.Equal(14, CInt(mvValue("SELECT ProcurementTime FROM tdProductSuppliers WHERE ProductID=800903 AND SupplierID=803 AND Price=5.25")))
    End Sub

    ' A dialog without its product ID, or with a text there, saves nothing and returns False.
    <Fact>
    Public Sub ProductSupplierDialogWithoutProductIDSavesNothing()
        Dim oCI As ClientInfo = moCore.goNewClientInfo()
        oCI.sAppPath = ProductSaveTests.gsWebPath()
        Assert.False(ProductSuppliersT.gbUpdateProductSupplier(oCI, "<DlgParams><txtSupplierID>806</txtSupplierID><txtPrice>3</txtPrice></DlgParams>"))
        Assert.False(ProductSuppliersT.gbUpdateProductSupplier(oCI, "<DlgParams><txtSupplierID>806</txtSupplierID><txtProductID>neu</txtProductID><txtPrice>3</txtPrice></DlgParams>"))
        ' No other test here uses supplier 806, so a count of 0 shows that neither call wrote a
        ' row; the transaction level of 0 shows that the failed calls left no transaction open.
        Assert.Equal(0, CInt(mvValue("SELECT COUNT(*) FROM tdProductSuppliers WHERE SupplierID=806")))
        Assert.Equal(0, oCI.oDataConn.lTransLevel)
    End Sub

    ' Saved a second time, a row keeps one price and one discount per tier, for customers, projects and suppliers.
    <Fact>
    Public Sub ProductTermsSavedTwiceKeepOneRowPerTier()
        Dim oCI As ClientInfo = moCore.oClientInfo
        ' Worked example: the row gives a base price of 10 and a discount of 2 at quantity 0,
        ' detail R0 adds quantity 10 (price 9, discount 5), R1 repeats quantity 0 with price 8,
        ' and R2 is empty, so each table should end with two rows (quantities 0 and 10). The
        ' string also supplies the outer document's closing tag.
        Dim sTerms As String = "<txtPrice_R0>10</txtPrice_R0><txtDiscount_R0>2</txtDiscount_R0><txtXmlDetailValues_R0><DlgParams><txtPriceQuantity_R0>10</txtPriceQuantity_R0>" &
            "<txtPrice_R0>9</txtPrice_R0><txtDiscountQuantity_R0>10</txtDiscountQuantity_R0><txtDiscount_R0>5</txtDiscount_R0><txtPriceQuantity_R1>0</txtPriceQuantity_R1><txtPrice_R1>8</txtPrice_R1>" &
            "<txtPriceQuantity_R2></txtPriceQuantity_R2><txtPrice_R2></txtPrice_R2><txtDiscountQuantity_R2></txtDiscountQuantity_R2><txtDiscount_R2></txtDiscount_R2></DlgParams></txtXmlDetailValues_R0></DlgParams>"
        ' sKey forms the tag names and lID fills them; with bSaved set, the IDOrig tag marks the
        ' row as already stored, so fnRow("Customer", 805, True) yields txtCustomerID_R0 and
        ' txtCustomerIDOrig_R0, both 805, followed by sTerms.
        Dim fnRow As Func(Of String, Integer, Boolean, String) = Function(sKey, lID, bSaved) "<DlgParams><txt" & sKey & "ID_R0>" & lID & "</txt" & sKey & "ID_R0>" &
            If(bSaved, "<txt" & sKey & "IDOrig_R0>" & lID & "</txt" & sKey & "IDOrig_R0>", "") & sTerms
        ' The first pass saves the rows as new and the second as edits of the saved rows, each
        ' time through all three grids with the same terms.
        For Each bSaved As Boolean In {False, True}
            Assert.True(ProductCustomersT.gbUpdateProductCustomers(oCI, 800905, fnRow("Customer", 805, bSaved)))
            Assert.True(ProductProjectsT.gbUpdateProjectProducts(oCI, 805, fnRow("Product", 800905, bSaved)))
            Assert.True(ProductSuppliersT.gbUpdateProductSuppliers(oCI, 800905, fnRow("Supplier", 805, bSaved)))
        Next
        ' The base price and discount (quantity 0) and the tier of quantity 10; a supplier's base values are in tdProductSuppliers.
        For Each sTable As String In {"tdProductCustomerPrices", "tdProductCustomerDiscounts", "tdProductProjectPrices", "tdProductProjectDiscounts"}
            Assert.Equal(2, CInt(mvValue("SELECT COUNT(*) FROM " & sTable & " WHERE ProductID=800905")))
        Next
        ' For suppliers only the quantity-10 tier is counted; one row after two saves means the
        ' second save did not add a copy.
        Assert.Equal(1, CInt(mvValue("SELECT COUNT(*) FROM tdProductSupplierPrices WHERE ProductID=800905 AND Quantity=10")))
        Assert.Equal(1, CInt(mvValue("SELECT COUNT(*) FROM tdProductSupplierDiscounts WHERE ProductID=800905 AND Quantity=10")))
    End Sub

    <Fact>
    Public Sub ProductSupplierDialogWithoutTableDefinitionLeavesNoOpenTransaction()
        Dim oCI As ClientInfo = moCore.goNewClientInfo()
        ' The app path is set to a folder named noapp below the fixture's data folder, so the
        ' dialog cannot find its table definition below that path; the pair 800904/804 is inserted
        ' first, so the call runs against an existing row.
        oCI.sAppPath = IO.Path.Combine(moCore.sDataFolder, "noapp")
        DataParams.glParamExecute(oCI, "INSERT INTO tdProductSuppliers (ProductID, SupplierID) VALUES (800904, 804)", PublicEnums.glDataSourceCustomer)
        Assert.False(ProductSuppliersT.gbUpdateProductSupplier(oCI, "<DlgParams><txtSupplierID>804</txtSupplierID><txtProductID>800904</txtProductID><txtPrice>1</txtPrice></DlgParams>"))
        ' The failed save must not leave a transaction open on this client's connection.
        Assert.Equal(0, oCI.oDataConn.lTransLevel)
    End Sub

End Class
