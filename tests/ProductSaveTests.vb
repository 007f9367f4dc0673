Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate
Imports Xunit

' Part 004: the product edit form saved through ie50/system/editsave.aspx's dispatcher, which runs the
' save handlers registered for "products" (ProductMain, ProductPrices, ProductDiscounts, ProductValuation).
<Collection("Core")>
Public Class ProductSaveTests
    ''' <summary>
    ''' The collection fixture is shared by every test in the "Core" collection, so its client info
    ''' carries error text and the division number from one test to the next. mbSave clears the
    ''' errors, and the valuation tests put the division back in a Finally block.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    ''' <summary>
    ''' xUnit builds this class anew for each test but passes in the same fixture instance each
    ''' time.
    ''' </summary>
    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    ''' <summary>The web application's folder (it holds ie50/base/products/tableproducts.xml).</summary>
    Friend Shared Function gsWebPath() As String
        ' Starts at the test binary folder and walks up through the parent folders until one
        ' contains Web/ie50/base/products/tableproducts.xml, then returns that folder's Web
        ' subfolder.
        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory
        Do While sDir IsNot Nothing AndAlso Not IO.File.Exists(IO.Path.Combine(sDir, "Web", "ie50", "base", "products", "tableproducts.xml"))
            ' TrimEnd strips a trailing separator so that GetDirectoryName returns the parent
            ' folder rather than the same one. For example, ".../bin/Debug/" is read as
            ' ".../bin/Debug" and yields ".../bin".
            sDir = IO.Path.GetDirectoryName(sDir.TrimEnd(IO.Path.DirectorySeparatorChar))
        Loop
        Return IO.Path.Combine(sDir, "Web")
    End Function

    ''' <summary>
    ''' Reads the arguments as name/value pairs. For example, gsXml("txtName1", "A&amp;B") gives
    ''' "&lt;DlgParams&gt;&lt;txtName1&gt;A&amp;amp;B&lt;/txtName1&gt;&lt;/DlgParams&gt;". Only
    ''' values are escaped; element names are written as given. With an odd count the last name is
    ''' dropped, because the loop stops at Length - 2. With no arguments the result is an empty
    ''' DlgParams element.
    ''' </summary>
    Friend Shared Function gsXml(ByVal ParamArray asPairs() As String) As String
        Dim sXml As String = "<DlgParams>"
        For lIndex As Integer = 0 To asPairs.Length - 2 Step 2
            sXml &= "<" & asPairs(lIndex) & ">" & Security.SecurityElement.Escape(asPairs(lIndex + 1)) & "</" & asPairs(lIndex) & ">"
        Next
        Return sXml & "</DlgParams>"
    End Function

    ''' <summary>
    ''' Saves the way editsave.aspx does, by running gbRunBaseUpdates for the "products" edit, and
    ''' returns its success flag. The filled update info comes back ByRef, so callers can read
    ''' sNewRecordID and bReload. An empty sRecordID is how the tests create a new product.
    ''' </summary>
    Private Function mbSave(ByVal sRecordID As String, ByVal sNew As String, ByVal sOrig As String, ByRef oUpdate As BaseUpdateInfo) As Boolean
        ' Inserts post no original values, so the handlers get an empty DlgParams element instead
        ' of an empty string.
        If sOrig = "" Then sOrig = "<DlgParams/>"
        oUpdate = New BaseUpdateInfo With {.sEditName = "products", .sRecordID = sRecordID, .sXmlNewValues = sNew, .sXmlOrigValues = sOrig, .sAppPath = gsWebPath()}
        ' Clearing the shared errors first means sErrText after the call reflects only this save.
        ' Tests that save twice, or that assert on the text, depend on this.
        moCore.oClientInfo.oErrors.bClear()
        Return dorrador.Web.EditSave.gbRunBaseUpdates(moCore.oClientInfo, oUpdate)
    End Function

    Private Function mvValue(ByVal sSQL As String, ByVal ParamArray avValues() As Object) As Object
        Return DataParams.gvntGetParamValue(moCore.oClientInfo, sSQL, PublicEnums.glDataSourceCustomer, Nothing, avValues)
    End Function

    ''' <summary>
    ''' Runs a statement on the customer data source with the same parameter binding as mvValue. The
    ''' tests use it to seed rows that the save handlers then read.
    ''' </summary>
    Private Sub mExec(ByVal sSQL As String, ByVal ParamArray avValues() As Object)
        DataParams.glParamExecute(moCore.oClientInfo, sSQL, PublicEnums.glDataSourceCustomer, avValues)
    End Sub

    ''' <summary>Saves a new product (main page) and returns its ID.</summary>
    Private Function mlNewProduct(ByVal sNumber As String, ByVal ParamArray asMore() As String) As Integer
        ' This is the smallest main page the tests save: a number, a name built from it (for
        ' example "Artikel P004-UPD"), base unit Stk and product type 1. Later tests compare
        ' stored names against that derived name.
        Dim colPairs As New List(Of String) From {"txtProductNumber", sNumber, "txtName1", "Artikel " & sNumber, "cboBaseUnit", "Stk", "cboProductType", "1"}
        ' Extra pairs are appended after the defaults. A field repeated here appears twice in the
        ' XML; it does not replace the default.
        colPairs.AddRange(asMore)
        Dim oUpdate As BaseUpdateInfo = Nothing
        ' The error text is the assertion message, so a failed insert shows why the handlers
        ' refused it.
        Assert.True(mbSave("", gsXml(colPairs.ToArray()), "", oUpdate), moCore.oClientInfo.oErrors.sErrText)
        Return CInt(oUpdate.sNewRecordID)
    End Function

    <Fact>
    Public Sub ProductMainInsertsProductWithUnitsAndMainSupplier()
        mExec("INSERT INTO tdSuppliers (SupplierID, CurrencyUnit) VALUES (400101, 'CHF')")
        Dim oUpdate As BaseUpdateInfo = Nothing
        Assert.True(mbSave("", gsXml("txtProductNumber", "P004-INS", "txtName1", "Schraube", "cboBaseUnit", "Stk", "cboProductType", "1",
                                     "cboSalesUnit", "Kart", "cboStockUnit", "Stk", "cboMainSupplier", "400101"), "", oUpdate), moCore.oClientInfo.oErrors.sErrText)
        Dim lID As Integer = CInt(oUpdate.sNewRecordID)
        Assert.True(oUpdate.bReload)
        Assert.Equal("Schraube", mvValue("SELECT Name1 FROM tdProducts WHERE ProductID=@p0 AND ProductNumber='P004-INS'", lID))
        ' The creation user is stamped from the fixture's session, which runs as ADMIN.
        Assert.Equal("ADMIN", mvValue("SELECT CreationUser FROM tdProducts WHERE ProductID=@p0", lID))
        Assert.Equal("Kart", mvValue("SELECT Unit FROM tdProductUnits WHERE ProductID=@p0", lID))
        ' Only the sales unit Kart gets a unit row. The stock unit Stk, equal to the base unit,
        ' adds none, so the count is 1.
        Assert.Equal(1, CInt(mvValue("SELECT COUNT(*) FROM tdProductUnits WHERE ProductID=@p0", lID)))
        Assert.Equal("CHF", mvValue("SELECT CurrUnit FROM tdProductSuppliers WHERE ProductID=@p0 AND SupplierID=400101", lID))
    End Sub

    <Fact>
    Public Sub ProductMainRefusesTakenProductNumber()
        ' The first save takes the number. The second save below posts the same number and must
        ' fail.
        mlNewProduct("P004-UNIQUE")
        Dim oUpdate As BaseUpdateInfo = Nothing
        Assert.False(mbSave("", gsXml("txtProductNumber", "P004-UNIQUE", "txtName1", "Zweiter", "cboBaseUnit", "Stk", "cboProductType", "1"), "", oUpdate))
        Assert.Contains("P004-UNIQUE", moCore.oClientInfo.oErrors.sErrText)
        ' The refused insert leaves exactly the one row created by mlNewProduct.
        Assert.Equal(1, CInt(mvValue("SELECT COUNT(*) FROM tdProducts WHERE ProductNumber='P004-UNIQUE'")))
    End Sub

    <Fact>
    Public Sub ProductMainUpdateStampsChangeAndSyncsDescription()
        Dim lID As Integer = mlNewProduct("P004-UPD")
        ' Seeds a language-D description row and a component row whose ID equals the product ID.
        ' The update is expected to carry the new name and base unit into both.
        mExec("INSERT INTO tdProductDesc (ProductID, Language, Name1, Name2) VALUES (@p0, 'D', 'alt', 'alt')", lID)
        mExec("INSERT INTO tdComponents (ComponentID, ProductID, BaseUnit) VALUES (@p0, @p0, 'Stk')", lID)
        ' The originals mirror what mlNewProduct stored, so the name (to "Neu") and the base unit
        ' (to "kg") are the only differences the handlers see.
        Dim sOrig As String = gsXml("txtProductNumber", "P004-UPD", "txtName1", "Artikel P004-UPD", "cboBaseUnit", "Stk", "cboProductType", "1")
        Dim oUpdate As BaseUpdateInfo = Nothing
        Assert.True(mbSave(CStr(lID), gsXml("txtProductNumber", "P004-UPD", "txtName1", "Neu", "cboBaseUnit", "kg", "cboProductType", "1"), sOrig, oUpdate))
        Assert.True(oUpdate.bReload)
        Assert.Equal("ADMIN", mvValue("SELECT ChangeUser FROM tdProducts WHERE ProductID=@p0 AND Name1='Neu' AND BaseUnit='kg'", lID))
        Assert.Equal("Neu", mvValue("SELECT Name1 FROM tdProductDesc WHERE ProductID=@p0", lID))
        Assert.Equal("kg", mvValue("SELECT BaseUnit FROM tdComponents WHERE ProductID=@p0", lID))
    End Sub

    ' A base unit change is refused once the product has stock; a change of the product type only when
    ' the new type keeps no stock.
    <Theory>
    <InlineData("kg", "1", False)>
    <InlineData("Stk", "2", False)>
    <InlineData("Stk", "1", True)>
    Public Sub ProductMainUpdateChecksUsedProduct(ByVal sNewUnit As String, ByVal sNewType As String, ByVal bSaved As Boolean)
        ' Appending unit and type keeps the number unique per case, for example "P004-USEDkg1", so
        ' the cases do not collide on the unique-number check.
        Dim lID As Integer = mlNewProduct("P004-USED" & sNewUnit & sNewType)
        ' A tdStockMain row for the product is what makes it count as having stock.
        mExec("INSERT INTO tdStockMain (StockMainID, ProductID) VALUES (@p0, @p0)", lID)
        Dim sOrig As String = gsXml("txtName1", "A", "cboBaseUnit", "Stk", "cboProductType", "1")
        Dim oUpdate As BaseUpdateInfo = Nothing
        ' The cases: kg/1 changes the base unit and is refused; Stk/2 changes the type to 2 and is
        ' refused; Stk/1 changes only the name and saves.
        Assert.Equal(bSaved, mbSave(CStr(lID), gsXml("txtName1", "B", "cboBaseUnit", sNewUnit, "cboProductType", sNewType), sOrig, oUpdate))
        ' When the save is refused, the name stays the one mlNewProduct wrote. This shows that the
        ' name change, not only the unit or type change, was left unwritten.
        Assert.Equal(If(bSaved, "B", "Artikel P004-USED" & sNewUnit & sNewType), mvValue("SELECT Name1 FROM tdProducts WHERE ProductID=@p0", lID))
    End Sub

    <Fact>
    Public Sub ProductMainCopyModeCopiesChildDataStockSettingsLockAndValuation()
        Dim lOrig As Integer = mlNewProduct("P004-ORIG")
        ' Gives the original non-default stock settings, a memo and a stock of 5, so the copy can
        ' be checked for what it carries over and what it resets.
        mExec("UPDATE tdProducts SET StockUnit='Stk', AllowNegative=-1, LockTypes=1, MemoText='Notiz', Stock=5 WHERE ProductID=@p0", lOrig)
        Dim lPriceID As Integer = RecordID.glGetNextRecordID(moCore.oClientInfo, "tdPriceListProducts")
        mExec("INSERT INTO tdPriceListProducts (PriceID, PricelistID, ProductID, Quantity, Price) VALUES (@p1, 1, @p0, 0, 9.5)", lOrig, lPriceID)
        mExec("INSERT INTO tdProductUnits (ProductID, Unit, UnitConversion, UnitDecimals) VALUES (@p0, 'Pal', 100, 0)", lOrig)
        mExec("INSERT INTO tdProductStockInfo (ProductID, DivisionNr, VariantID, CalcPurchasePrice, Stock) VALUES (@p0, 0, 0, 12.5, 5)", lOrig)

        ' Passing txtOrigProductID makes this insert a copy of lOrig. Revenue base 5 values stock
        ' at the calculated purchase price, so the copied 12.5 becomes the valuation price on both
        ' the stock-info row and the product.
        Dim lCopy As Integer = mlNewProduct("P004-COPY", "cboRevenueBase", "5", "txtOrigProductID", CStr(lOrig))
        Assert.Equal(9.5D, CDec(mvValue("SELECT Price FROM tdPriceListProducts WHERE ProductID=@p0", lCopy)))
        Assert.NotEqual(lPriceID, CInt(mvValue("SELECT PriceID FROM tdPriceListProducts WHERE ProductID=@p0", lCopy)))
        Assert.Equal("Pal", mvValue("SELECT Unit FROM tdProductUnits WHERE ProductID=@p0", lCopy))
        Assert.Equal(12.5D, CDec(mvValue("SELECT ValuationPrice FROM tdProductStockInfo WHERE ProductID=@p0 AND DivisionNr=0", lCopy)))
        Assert.Equal(12.5D, CDec(mvValue("SELECT ValuationPrice FROM tdProducts WHERE ProductID=@p0", lCopy)))
        ' The stock of 5 is reset to 0 on the copy, while AllowNegative and LockTypes carry over
        ' from the original.
        Assert.Equal(0D, CDec(mvValue("SELECT Stock FROM tdProducts WHERE ProductID=@p0 AND AllowNegative=-1 AND LockTypes=1", lCopy)))
        Assert.Equal("Notiz", mvValue("SELECT MemoText FROM tdProducts WHERE ProductID=@p0", lCopy))
        ' The copy gets its own stock lock row, with exclusion "IN;OUT" and FromNumber set to the
        ' copy's number.
        Assert.Equal("IN;OUT", mvValue("SELECT MovementExclusion FROM tdStockLocks WHERE EntityName='Products' AND RecordID=@p0 AND FromNumber='P004-COPY'", lCopy))
    End Sub

    ' The price page acts only when its record-ID field names the record being saved.
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ProductPricesSavesPriceListRows(ByVal bMatching As Boolean)
        ' The Boolean in the number ("P004-PRICETrue" or "P004-PRICEFalse") keeps the two cases
        ' apart.
        Dim lID As Integer = mlNewProduct("P004-PRICE" & bMatching)
        Dim oUpdate As BaseUpdateInfo = Nothing
        ' Page 4's record-ID field holds either this product's ID or "1". With "1" the save still
        ' reports success, but bReload stays False and no price row is written. The _R0 suffix
        ' marks the first grid row.
        Assert.True(mbSave(CStr(lID), gsXml("txtXmlMasterPageRecordID4", If(bMatching, CStr(lID), "1"), "cboPriceListID_R0", "3", "txtQuantity_R0", "10", "txtPrice_R0", "7.25", "txtPriceUnit_R0", "1"), "<DlgParams/>", oUpdate))
        Assert.Equal(bMatching, oUpdate.bReload)
        Assert.Equal(If(bMatching, 1, 0), CInt(mvValue("SELECT COUNT(*) FROM tdPriceListProducts WHERE ProductID=@p0 AND PricelistID=3 AND Quantity=10 AND Price=7.25", lID)))
    End Sub

    ' Posted together with the price page, the discount page reads its own rows' quantities.
    <Fact>
    Public Sub ProductDiscountsSavesAndClearsDiscountListRows()
        Dim lID As Integer = mlNewProduct("P004-DISC")
        Dim oUpdate As BaseUpdateInfo = Nothing
        ' Pages 4 and 5 share one post. The quantity 10 must land on the price row and 5 on the
        ' discount row, because each page reads its own quantity field.
        Assert.True(mbSave(CStr(lID), gsXml("txtXmlMasterPageRecordID4", CStr(lID), "cboPriceListID_R0", "3", "txtQuantity_R0", "10", "txtPrice_R0", "7.25",
                                            "txtXmlMasterPageRecordID5", CStr(lID), "cboDiscountListID_R0", "2", "txtDiscountQuantity_R0", "5", "txtDiscount_R0", "3.5"), "<DlgParams/>", oUpdate))
        Assert.True(oUpdate.bReload)
        Dim lDiscountID As Integer = CInt(mvValue("SELECT DiscountID FROM tdDiscountListProducts WHERE ProductID=@p0 AND DiscountListID=2 AND Quantity=5 AND Discount=3.5", lID))
        Assert.True(mbSave(CStr(lID), gsXml("txtXmlMasterPageRecordID5", CStr(lID), "txtDiscountIDOrig_R0", CStr(lDiscountID), "cboDiscountListID_R0", ""), "<DlgParams/>", oUpdate))
        Assert.Equal(0, CInt(mvValue("SELECT COUNT(*) FROM tdDiscountListProducts WHERE ProductID=@p0", lID)))
    End Sub

    ' Revenue base 5 values each stock row at its calculated purchase price, 9 at the main supplier's net
    ' price; the client's division gets the page's prices, division 0 the "Div" ones.
    <Theory>
    <InlineData("5", 2, 20.0, 25.0)>
    <InlineData("9", 0, 45.0, 45.0)>
    Public Sub ProductValuationWritesStockInfoSettingsUnitAndLock(ByVal sRevenueBase As String, ByVal lDivision As Integer, ByVal dValuation As Double, ByVal dValuationDiv As Double)
        ' Deleting before inserting means supplier 400102 exists with EUR in both theory cases.
        mExec("DELETE FROM tdSuppliers WHERE SupplierID=400102")
        mExec("INSERT INTO tdSuppliers (SupplierID, CurrencyUnit) VALUES (400102, 'EUR')")
        Dim lID As Integer = mlNewProduct("P004-VAL" & sRevenueBase, "cboMainSupplier", "400102")
        ' Net supplier price per unit is 100 less 10 % = 90, divided by price unit 2 = 45. This is
        ' the valuation both rows expect for revenue base 9.
        mExec("UPDATE tdProductSuppliers SET Price=100, Discount=10, PriceUnit=2 WHERE ProductID=@p0", lID)
        ' Page 7's fields. With division 2, that division's row gets txtCalcPurchasePrice 20 and
        ' division 0 gets the Div price 25. In the base-9 case the client's division is 0, so both
        ' queries hit the same row, which must then carry CalcPurchasePrice 25.
        Dim asPage() As String = {"txtXmlMasterPageRecordID7", CStr(lID), "txtCombValuation", "", "cboAllowNegative", "-1", "cboStockUnit", "Kart",
            "cboStockWithDrawalType", "1", "cboStockWithDrawalProcedure", "2", "chkDivisionDependency", "0", "cboLockTypes", "1",
            "cboRevenueBase", sRevenueBase, "cboReplaceMeanPurchasePrice", "0", "txtCalcPurchasePrice", "20", "txtCalcPurchasePriceDiv", "25",
            "txtCalcPurchasePrice2", "30", "txtCalcPurchasePrice2Div", "30", "txtMainWarehouse", "7", "txtMainWarehouseDiv", "7"}
        ' The originals have an empty stock unit, lock types and prices, and AllowNegative 0.
        ' Every setting the page posts therefore counts as changed.
        Dim sOrig As String = gsXml("cboAllowNegative", "0", "cboStockUnit", "", "cboStockWithDrawalType", "1", "cboStockWithDrawalProcedure", "2",
            "chkDivisionDependency", "0", "cboLockTypes", "", "cboRevenueBase", "0", "cboReplaceMeanPurchasePrice", "0", "txtCalcPurchasePrice", "",
            "txtCalcPurchasePriceDiv", "", "txtCalcPurchasePrice2", "", "txtCalcPurchasePrice2Div", "", "txtMainWarehouse", "", "txtMainWarehouseDiv", "")
        Dim oUpdate As BaseUpdateInfo = Nothing
        ' The division is set on the shared client info. The Finally block restores 0 even if the
        ' save assertion fails, so later tests in the collection are unaffected.
        moCore.oClientInfo.oClientProperties.lDivisionNr = lDivision
        Try
            Assert.True(mbSave(CStr(lID), gsXml(asPage), sOrig, oUpdate), moCore.oClientInfo.oErrors.sErrText)
        Finally
            moCore.oClientInfo.oClientProperties.lDivisionNr = 0
        End Try
        Assert.Equal(CDec(dValuation), CDec(mvValue("SELECT ValuationPrice FROM tdProductStockInfo WHERE ProductID=@p0 AND DivisionNr=@p1 AND VariantID=0 AND CalcPurchasePrice2=30 AND MainWarehouse=7", lID, lDivision)))
        Assert.Equal(CDec(dValuationDiv), CDec(mvValue("SELECT ValuationPrice FROM tdProductStockInfo WHERE ProductID=@p0 AND DivisionNr=0 AND VariantID=0 AND CalcPurchasePrice=25", lID)))
        Assert.Equal("Kart", mvValue("SELECT StockUnit FROM tdProducts WHERE ProductID=@p0 AND AllowNegative=-1 AND LockTypes=1 AND StockWithDrawalProcedure=2", lID))
        ' Setting stock unit Kart also adds a Kart unit row.
        Assert.Equal("Kart", mvValue("SELECT Unit FROM tdProductUnits WHERE ProductID=@p0 AND Unit='Kart'", lID))
        ' Lock type 1 results in exactly one lock row for the product.
        Assert.Equal(1, CInt(mvValue("SELECT COUNT(*) FROM tdStockLocks WHERE EntityName='Products' AND RecordID=@p0", lID)))
    End Sub

    ' A page without the main warehouse fields updates the existing stock rows and keeps their warehouse.
    <Fact>
    Public Sub ProductValuationWithoutWarehouseFieldsKeepsStoredWarehouse()
        Dim lID As Integer = mlNewProduct("P004-VALNOWH")
        ' Two stored rows, division 2 with warehouse 7 and division 0 with warehouse 8. The page
        ' below posts new prices but no txtMainWarehouse fields.
        mExec("INSERT INTO tdProductStockInfo (ProductID, DivisionNr, VariantID, CalcPurchasePrice, MainWarehouse) VALUES (@p0, 2, 0, 10, 7)", lID)
        mExec("INSERT INTO tdProductStockInfo (ProductID, DivisionNr, VariantID, CalcPurchasePrice, MainWarehouse) VALUES (@p0, 0, 0, 10, 8)", lID)
        Dim sPage As String = gsXml("txtXmlMasterPageRecordID7", CStr(lID), "txtCombValuation", "", "cboAllowNegative", "0", "cboStockUnit", "",
            "cboStockWithDrawalType", "1", "cboStockWithDrawalProcedure", "2", "chkDivisionDependency", "0", "cboLockTypes", "",
            "cboRevenueBase", "5", "cboReplaceMeanPurchasePrice", "0", "txtCalcPurchasePrice", "20", "txtCalcPurchasePriceDiv", "25",
            "txtCalcPurchasePrice2", "", "txtCalcPurchasePrice2Div", "")
        Dim sOrig As String = gsXml("cboAllowNegative", "0", "cboStockUnit", "", "cboStockWithDrawalType", "1", "cboStockWithDrawalProcedure", "2",
            "chkDivisionDependency", "0", "cboLockTypes", "", "cboRevenueBase", "5", "cboReplaceMeanPurchasePrice", "0", "txtCalcPurchasePrice", "10",
            "txtCalcPurchasePriceDiv", "10", "txtCalcPurchasePrice2", "", "txtCalcPurchasePrice2Div", "")
        Dim oUpdate As BaseUpdateInfo = Nothing
        moCore.oClientInfo.oClientProperties.lDivisionNr = 2
        Try
            Assert.True(mbSave(CStr(lID), sPage, sOrig, oUpdate), moCore.oClientInfo.oErrors.sErrText)
        Finally
            moCore.oClientInfo.oClientProperties.lDivisionNr = 0
        End Try
        ' No rows are added: both existing rows are updated in place, with prices 20 and 25 and
        ' their warehouses 7 and 8 unchanged.
        Assert.Equal(2, CInt(mvValue("SELECT COUNT(*) FROM tdProductStockInfo WHERE ProductID=@p0", lID)))
        Assert.Equal(7, CInt(mvValue("SELECT MainWarehouse FROM tdProductStockInfo WHERE ProductID=@p0 AND DivisionNr=2 AND CalcPurchasePrice=20", lID)))
        Assert.Equal(8, CInt(mvValue("SELECT MainWarehouse FROM tdProductStockInfo WHERE ProductID=@p0 AND DivisionNr=0 AND CalcPurchasePrice=25", lID)))
    End Sub

    <Fact>
    Public Sub EditSavePageSavesNewProductAndShowsReload()
        ' Logs in through the login page on a fresh session. The session's ClientInfo then gets
        ' the same web path mbSave uses.
        Dim oSession As Global.System.Web.SessionState.HttpSessionStateContainer = LoginPageTests.goNewSession()
        LoginPageTests.gsRunPage(New dorrador.Web.LoginPage, "login.aspx", "UserName=Admin&Password=admin&Database=wfUser_Demo", oSession)
        CType(LoginPageTests.gvntSessionValue(oSession, "ClientInfo"), ClientInfo).sAppPath = gsWebPath()
        Dim sXml As String = gsXml("txtProductNumber", "P004-PAGE", "txtName1", "Seite", "cboBaseUnit", "Stk", "cboProductType", "1")
        ' Empty RecordID means insert. The XML is URL-encoded so its angle brackets survive the
        ' query string.
        Dim sHtml As String = LoginPageTests.gsRunPage(New dorrador.Web.EditSave, "editsave.aspx", "EditName=products&RecordID=&XmlNewValues=" & Global.System.Web.HttpUtility.UrlEncode(sXml), oSession)
        Assert.Contains("<div id=""Result"">OK</div>", sHtml)
        ' Reload is written as -1, the integer form of VB's True.
        Assert.Contains("<div id=""Reload"">-1</div>", sHtml)
        Dim lID As Integer = CInt(mvValue("SELECT ProductID FROM tdProducts WHERE ProductNumber='P004-PAGE'"))
        Assert.Contains("<div id=""RecordID"">" & lID & "</div>", sHtml)
        ' The same number again is refused, and the page shows why.
        sHtml = LoginPageTests.gsRunPage(New dorrador.Web.EditSave, "editsave.aspx", "EditName=products&RecordID=&XmlNewValues=" & Global.System.Web.HttpUtility.UrlEncode(sXml), oSession)
        Assert.Contains("<div id=""Result"">ERROR</div>", sHtml)
        ' The error names the taken number followed by its column in parentheses.
        Assert.Contains("P004-PAGE (ProductNumber)", sHtml)
    End Sub

End Class
