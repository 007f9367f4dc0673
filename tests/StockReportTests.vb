Imports System.Web
Imports System.Web.SessionState
Imports dorrador.Sys.Data
Imports dorrador.Web
Imports Xunit

' Parts 002 and 010: the stock reports from the standard report page (report.aspx), on the stock
' data of tests/data/stock.sql (ST-100 plain, ST-200 with serial numbers, ST-300 with batches;
' warehouses ST Hauptlager, ST Nebenlager and the rack ST Regal A; inventory 9001; session 9001).
<Collection("Core")>
Public Class StockReportTests
    ''' <summary>
    ''' The product range ST-100 to ST-399 covers the three stock.sql products. As a string, SX-1
    ''' sorts after ST-399, so it stays outside this range.
    ''' </summary>
    Private Const msProducts As String = "<txtProductFromExt>ST-100</txtProductFromExt><txtProductToExt>ST-399</txtProductToExt>"
    Private ReadOnly moCore As CoreFixture

    ''' <summary>
    ''' Shared because xUnit builds a new instance for every test, while the unit rows must be
    ''' inserted only once per process.
    ''' </summary>
    Private Shared mbUnitRowsMade As Boolean

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
        ' The constructor runs before each test, so this call and mMakeUnitRows are reached many
        ' times.
        TestData.gLoadOnce(oCore.oClientInfo, "stock.sql")
        mMakeUnitRows(oCore.oClientInfo)
    End Sub

    ''' <summary>
    ''' Product SX-1 (base unit Stk, no stock unit; a Kart holds 12 Stk) in warehouse SX Lager: 10 Stk of
    ''' batch X1 and 5 Stk of the expired batch X2, a session position of 3 Stk, and inventory 9401 counting
    ''' 2 Kart against a book stock of 24 Stk.
    ''' </summary>
    Private Shared Sub mMakeUnitRows(ByVal oCI As ClientInfo)
        ' Locking on the Type object with the flag checked inside lets only one thread insert the
        ' rows.
        SyncLock GetType(StockReportTests)
            If mbUnitRowsMade Then Return
            ' The 9401 IDs stay clear of the 9001 range used by stock.sql.
            gInsert(oCI, "tdWarehouses", "WarehouseID, WarehouseDesc, ParentID, MainParentID, WarehouseDeviceType", 9401, "SX Lager", 0, 9401, 0)
            gInsert(oCI, "tdProducts", "ProductID, ProductNumber, Matchcode, Name1, BaseUnit, BaseDecimals, MainSupplier, ProductType", 9401, "SX-1", "Kiste", "Kiste", "Stk", 0, 0, 1)
            ' One Kart holds 12 Stk, so the 2 Kart counted in inventory 9401 equal 24 Stk.
            gInsert(oCI, "tdProductUnits", "ProductID, Unit, UnitConversion, UnitDecimals", 9401, "Kart", 12, 0)
            gInsert(oCI, "tdProductVariants", "VariantID, ProductID, VariantDesc, isExpired, MainVariantID", 9401, 9401, "Charge X1", 0, 0)
            ' isExpired -1 (True) marks batch X2 as expired.
            gInsert(oCI, "tdProductVariants", "VariantID, ProductID, VariantDesc, isExpired, MainVariantID", 9402, 9401, "Charge X2", -1, 0)
            gInsert(oCI, "tdDimensionCombinations", "VariantID, DimensionID, DimensionValueID", 9402, 9002, 9402)
            ' The main quantity 15 is the 10 + 5 of the two warehouse rows below.
            gInsert(oCI, "tdStockMain", "StockMainID, ProductID, Quantity", 9401, 9401, 15)
            gInsert(oCI, "tdStockWarehouses", "StockWarehouseID, StockMainID, WarehouseID, VariantID, WarehouseQuantity, WarehouseUnit", 9401, 9401, 9401, 9401, 10, "Stk")
            gInsert(oCI, "tdStockWarehouses", "StockWarehouseID, StockMainID, WarehouseID, VariantID, WarehouseQuantity, WarehouseUnit", 9402, 9401, 9401, 9402, 5, "Stk")
            gInsert(oCI, "tdStockSessions", "SessionID, SessionDesc, MovementDate, Username, DivisionNr", 9401, "SX Zugang", New Date(2026, 1, 10), "Admin", 0)
            ' A session position of 3 Stk; StockUnitFallsBackToBaseUnit reads it through
            ' SessionPosList.
            gInsert(oCI, "tdStockSessionPos", "PosID, SessionID, MovementType, ProductID, SourceWarehouseID, TargetWarehouseID, PosState, MovementDate, Quantity, Unit, Price, WarehouseDevice",
                    9401, 9401, 9001, 9401, 0, 9401, 0, New Date(2026, 1, 10), 3, "Stk", 1, 0)
            gInsert(oCI, "tdInventory", "InventoryID, InventoryDesc", 9401, "SX Inventur")
            ' BalanceSystem 24 is booked in the base unit Stk, while BalanceCount 2 is counted in
            ' InventoryUnit Kart.
            gInsert(oCI, "tdInventoryPos", "PosID, InventoryPosID, InventoryID, WarehouseID, ProductID, FixVariantID, BalanceSystem, BalanceCount, InventoryUnit, Unit, PriceOpen, PriceClose, Locked",
                    9401, 9401, 9401, 9401, 9401, 0, 24, 2, "Kart", "Stk", 1, 1, 0)
            ' The flag is set only after all inserts have run.
            mbUnitRowsMade = True
        End SyncLock
    End Sub

    ''' <summary>A session of the administrator, logged in through the login page.</summary>
    Friend Shared Function goLoggedInSession() As HttpSessionStateContainer
        ' Logs in through LoginPage as Admin into wfUser_Demo; the session then holds the
        ' ClientInfo that ReportPage reads.
        Dim oSession As HttpSessionStateContainer = LoginPageTests.goNewSession()
        LoginPageTests.gsRunPage(New LoginPage, "login.aspx", "UserName=Admin&Password=admin&Database=wfUser_Demo", oSession)
        Return oSession
    End Function

    ''' <summary>Inserts a row of test data into the customer database, its values as parameters.</summary>
    Friend Shared Sub gInsert(ByVal oClientInfo As ClientInfo, ByVal sTable As String, ByVal sColumns As String, ByVal ParamArray avValues() As Object)
        ' One placeholder per value; for example, three values give "@p0, @p1, @p2". The table and
        ' column names go into the SQL as text, the values as parameters, and sColumns must list
        ' as many columns as there are values.
        Dim sNames As String = String.Join(", ", Enumerable.Range(0, avValues.Length).Select(Function(l) "@p" & l))
        DataParams.glParamExecute(oClientInfo, "INSERT INTO " & sTable & " (" & sColumns & ") VALUES (" & sNames & ")", glDataSourceCustomer, avValues)
    End Sub

    ''' <summary>
    ''' Page lPage of the report registered as sReport, from report.aspx: one line per table row, cells
    ''' joined by " | ".
    ''' </summary>
    Private Function msReport(ByVal sReport As String, ByVal sParams As String, Optional ByVal oSession As HttpSessionStateContainer = Nothing, Optional ByVal lPage As Integer = 1) As String
        ' Each call gets a fresh login unless a session is passed, which lets tests change
        ' settings such as the page size first.
        If oSession Is Nothing Then oSession = goLoggedInSession()
        ' The report name, page number and the DlgParams XML are each URL-encoded into the query.
        Dim sHtml As String = LoginPageTests.gsRunPage(New ReportPage, "report.aspx", "Report=" & HttpUtility.UrlEncode(sReport) & "&Page=" & lPage &
                                                       "&DlgParams=" & HttpUtility.UrlEncode("<DlgParams>" & sParams & "</DlgParams>"), oSession)
        ' Turns the HTML into lines: each row start becomes a line break and each cell boundary
        ' becomes " | ". For example, "<tr><td>a</td><td>b</td></tr>" becomes a line break
        ' followed by "a | b".
        sHtml = Text.RegularExpressions.Regex.Replace(sHtml, "<tr[^>]*>", vbLf)
        sHtml = Text.RegularExpressions.Regex.Replace(sHtml, "</t[dh]><t[dh][^>]*>", " | ")
        ' The negative lookahead keeps <img> tags so the SessionPosList state icon can be
        ' asserted; entities such as &nbsp; are left undecoded.
        Return Text.RegularExpressions.Regex.Replace(sHtml, "<(?!img)[^>]+>", "")
    End Function

    ' The report name of the query is a value of the lookup, not a part of its SQL.
    <Fact>
    Public Sub ReportPageTakesTheReportNameAsValue()
        ' %00 decodes to a NUL character inside the name; the page reports the report as not
        ' found.
        Assert.Contains("Bericht nicht gefunden", LoginPageTests.gsRunPage(New ReportPage, "report.aspx", "Report=Kein%00Bericht", goLoggedInSession()))
    End Sub

    <Fact>
    Public Sub CountingListShowsPositionsPerWarehouseWithSignatureFooter()
        ' In these dialog parameters, -1 ticks a checkbox and an empty value leaves it unticked.
        Dim sReport As String = msReport("CountingList", "<txtInventory>9001</txtInventory><chkShowBalanceSystem>-1</chkShowBalanceSystem>")
        Assert.Contains("Inventur:ST Inventur", sReport)
        ' Rows are grouped under a "Lager:" heading line for each warehouse.
        Assert.Contains(vbLf & "Lager: ST Hauptlager" & vbLf & "9001 | ST-100 | Schraube | 10 |  | Stk" & vbLf & "9003 | ST-200 | Messgeraet | 1 |  | Stk" & vbLf & "Lager: ST Nebenlager" & vbLf & "9002 | ST-100 | Schraube | 5 |  | Stk", sReport)
        Assert.Contains(" | Unterschrift | ", sReport)
    End Sub

    <Fact>
    Public Sub CountingProtocolShowsBookAndCountedStock()
        Dim sReport As String = msReport("CountingProtocol", "<txtInventory>9001</txtInventory><cboUnitType>SystemUnit</cboUnitType><chkShowBalanceSystem>-1</chkShowBalanceSystem>")
        Assert.Contains("Lager: ST Hauptlager" & vbLf & "ST-100 | Schraube | 10 | 9 | Stk" & vbLf & "ST-200 | Messgeraet | 1 | 1 | Stk", sReport)
    End Sub

    <Fact>
    Public Sub DifferencyListShowsDifferences()
        Dim sReport As String = msReport("DifferencyList", "<txtInventory>9001</txtInventory><cboUnitType>SystemUnit</cboUnitType><chkShowOnlyDifferences>-1</chkShowOnlyDifferences>")
        ' ST-100 was counted at 9 against a book stock of 10, giving -1. ST-200 matches (1 against
        ' 1), so it is left out when only differences are shown.
        Assert.Contains("Lager: ST Hauptlager" & vbLf & "ST-100 | Schraube | 9 | -1 | Stk", sReport)
        Assert.DoesNotContain("Messgeraet", sReport)
    End Sub

    <Fact>
    Public Sub ValuationListValuesBookAndCountedStockWithTotals()
        Dim sReport As String = msReport("ValuationList", "<cboInventory>9001</cboInventory>")
        ' Book 10 × 2.5 = 25, counted 9 × 2.5 = 22.5, difference -2.5.
        Assert.Contains("ST-100 | Schraube | Stk | 10 Stk | 2.5000 | 25.0000 | 9 Stk | 2.5000 | 22.5000 | -2.5000", sReport)
        ' ST Hauptlager's footer: book 25 + 100 (ST-200, 1 × 100) = 125, counted 22.5 + 100 =
        ' 122.5. The next line opens ST Nebenlager.
        Assert.Contains(vbLf & "Summe: |  |  |  |  | 125.0000 |  |  | 122.5000 | -2.5000" & vbLf & "Lager: ST Nebenlager", sReport)
        ' The later footer adds ST Nebenlager's 5 × 2.5 = 12.5: book 137.5 and counted 135. Its
        ' difference stays -2.5.
        Assert.Contains(vbLf & "Summe: |  |  |  |  | 137.5000 |  |  | 135.0000 | -2.5000", sReport)
    End Sub

    <Fact>
    Public Sub MovementListShowsBookedMovementsPerSession()
        Dim sReport As String = msReport("MovementList", "<chkAllDivisions>-1</chkAllDivisions><cboUnitType>BME</cboUnitType>" & msProducts)
        Assert.Contains("Sitzungsname: ST Wareneingang; Erfassungsdatum: ", sReport)
        ' The second batch row of ST-300 leaves the movement type and product columns empty.
        Assert.Contains("Benutzer: Administrator" & vbLf & "Zugang | ST-100 | Schraube |  |  | ST Hauptlager | 10 | Stk" & vbLf & "Zugang | ST-200 | Messgeraet |  |  | ST Hauptlager | 2 | Stk" & vbLf & "Abgang | ST-200 | Messgeraet |  | ST Hauptlager |  | 1 | Stk" & vbLf & "Zugang | ST-300 | Farbe | Charge C1 |  | ST Hauptlager | 20 | l" & vbLf & " |  |  | Charge C2 |  | ST Hauptlager | 10 | l", sReport)
    End Sub

    <Fact>
    Public Sub StockSerialNumberIndexAllShowsEverySerialWithState()
        Dim sReport As String = msReport("StockSerialNumberIndexAll", msProducts)
        ' Serial numbers keep a leading &nbsp; because msReport strips tags but does not decode
        ' entities.
        Assert.Contains("ST-200 | Messgeraet | &nbsp;SN-001 | Auf Lager | ST Hauptlager", sReport)
        Assert.Contains("ST-200 | Messgeraet | &nbsp;SN-002 | Entnommen", sReport)
        Assert.Contains("ST-200 | Messgeraet | &nbsp;SN-003 | Unbenutzt", sReport)
    End Sub

    ' As in the serial number index, the sort order takes the query's columns only.
    <Theory>
    <InlineData("SerialNumber DESC", "&nbsp;SN-003 | Unbenutzt |  | " & vbLf & "ST-200 | Messgeraet | &nbsp;SN-002 | Entnommen |  | " & vbLf & "ST-200 | Messgeraet | &nbsp;SN-001 | Auf Lager | ST Hauptlager | ")>
    <InlineData("Seriennummer", "&nbsp;SN-001 | Auf Lager | ST Hauptlager | " & vbLf & "ST-200 | Messgeraet | &nbsp;SN-002 | Entnommen |  | " & vbLf & "ST-200 | Messgeraet | &nbsp;SN-003 | Unbenutzt |  | ")>
    Public Sub StockSerialNumberIndexAllSortsByKnownColumnsOnly(ByVal sOrder As String, ByVal sRows As String)
        ' "SerialNumber DESC" puts SN-003 first. "Seriennummer" names no query column, so the rows
        ' keep the default order SN-001 to SN-003.
        Assert.Contains(sRows, msReport("StockSerialNumberIndexAll", "<cboOrder>" & sOrder & "</cboOrder>" & msProducts))
    End Sub

    <Fact>
    Public Sub StockSerialNumberTraceShowsMovementsPerSerial()
        Dim sReport As String = msReport("StockSerialNumberTrace", "<txtProductNumber>9002</txtProductNumber><txtProductNumberExt>ST-200</txtProductNumberExt>")
        Assert.Contains("Seriennummer: &nbsp;SN-002; Status: Entnommen" & vbLf & "Zugang | 9002 | ", sReport)
        Assert.Contains(vbLf & "Abgang | 9003 | ", sReport)
    End Sub

    <Fact>
    Public Sub SessionPosListShowsPositionsWithValueAndState()
        Dim sReport As String = ""
        ' The report runs inside gWithEditions with WWS4; sReport is assigned in the lambda and
        ' checked after it.
        moCore.gWithEditions("WWS4", Sub() sReport = msReport("SessionPosList", "<chkAllDivisions>-1</chkAllDivisions><cboUnitType>BME</cboUnitType>" & msProducts))
        Assert.Contains("Sitzungsname: ST Wareneingang; Bewegungsdatum: ", sReport)
        ' 10 Stk at 2.50; the img tag of the processed position survives msReport.
        Assert.Contains(" | ST-100 | Schraube |  |  | ST Hauptlager | 10 | Stk | 2.50 | <img SRC=""../../images/Stock/Position_Processed.gif"">", sReport)
    End Sub

    <Fact>
    Public Sub StockChargeIndexShowsBatchesOfProduct()
        Dim sReport As String = msReport("StockChargeIndex", "<txtProductNumber>9003</txtProductNumber><txtProductNumberExt>ST-300</txtProductNumberExt>")
        Assert.Contains("Artikelnummer: ST-300; Matchcode: Farbe" & vbLf & "Auf Lager | Charge C1 | ST Hauptlager | 20 | l" & vbLf & "Auf Lager | Charge C2 | ST Hauptlager | 10 | l", sReport)
    End Sub

    ' As in the batch index of all products, the sort order takes the query's columns only.
    <Theory>
    <InlineData("WarehouseQuantity", "Auf Lager | Charge C2 | ST Hauptlager | 10 | l" & vbLf & "Auf Lager | Charge C1 | ST Hauptlager | 20 | l")>
    <InlineData("Menge", "Auf Lager | Charge C1 | ST Hauptlager | 20 | l" & vbLf & "Auf Lager | Charge C2 | ST Hauptlager | 10 | l")>
    Public Sub StockChargeIndexSortsByKnownColumnsOnly(ByVal sOrder As String, ByVal sRows As String)
        ' WarehouseQuantity ascending puts C2 (10) before C1 (20); "Menge" is not a query column
        ' and keeps C1 first.
        Assert.Contains("Artikelnummer: ST-300; Matchcode: Farbe" & vbLf & sRows, msReport("StockChargeIndex", "<cboOrder>" & sOrder & "</cboOrder><txtProductNumber>9003</txtProductNumber><txtProductNumberExt>ST-300</txtProductNumberExt>"))
    End Sub

    <Fact>
    Public Sub StockChargeIndexAllGroupsBatchesByProduct()
        Dim sReport As String = msReport("StockChargeIndexAll", msProducts)
        Assert.Contains("ST-300 Farbe" & vbLf & "Charge C1 | ST Hauptlager | 20 | l" & vbLf & "Charge C2 | ST Hauptlager | 10 | l", sReport)
    End Sub

    ' The sort order takes the query's columns, each with ASC or DESC; a value naming none of them stays
    ' out of the SQL and the batches keep their default order.
    <Theory>
    <InlineData("WarehouseQuantity", "Charge C2 | ST Hauptlager | 10 | l" & vbLf & "Charge C1 | ST Hauptlager | 20 | l")>
    <InlineData("w.WarehouseDesc, WarehouseQuantity DESC", "Charge C1 | ST Hauptlager | 20 | l" & vbLf & "Charge C2 | ST Hauptlager | 10 | l")>
    <InlineData("Menge", "Charge C1 | ST Hauptlager | 20 | l" & vbLf & "Charge C2 | ST Hauptlager | 10 | l")>
    Public Sub StockChargeIndexAllSortsByKnownColumnsOnly(ByVal sOrder As String, ByVal sRows As String)
        ' With "w.WarehouseDesc, WarehouseQuantity DESC", both batches lie in ST Hauptlager, so
        ' the quantity decides and C1 (20) comes first.
        Assert.Contains("ST-300 Farbe" & vbLf & sRows, msReport("StockChargeIndexAll", "<cboOrder>" & sOrder & "</cboOrder>" & msProducts))
    End Sub

    <Fact>
    Public Sub StockSerialNumberIndexShowsOneColumnPerSerialDimension()
        Dim sReport As String = msReport("StockSerialNumberIndex", "<txtProductNumber>9002</txtProductNumber><txtProductNumberExt>ST-200</txtProductNumberExt>")
        Assert.Contains("Status | Seriennummer | Lager | Variante", sReport)
        Assert.Contains("Auf Lager | &nbsp;SN-001 | ST Hauptlager", sReport)
    End Sub

    ' The sort order takes the query's columns, the serial number columns among them; a value naming
    ' none of them stays out of the SQL and the serial numbers keep their default order.
    <Theory>
    <InlineData("SN9001 DESC", "Unbenutzt | &nbsp;SN-003 |  | " & vbLf & "Entnommen | &nbsp;SN-002 |  | " & vbLf & "Auf Lager | &nbsp;SN-001 | ST Hauptlager")>
    <InlineData("SerialState DESC", "Unbenutzt | &nbsp;SN-003 |  | " & vbLf & "Entnommen | &nbsp;SN-002 |  | " & vbLf & "Auf Lager | &nbsp;SN-001 | ST Hauptlager")>
    <InlineData("Seriennummer", "Auf Lager | &nbsp;SN-001 | ST Hauptlager | " & vbLf & "Entnommen | &nbsp;SN-002 |  | " & vbLf & "Unbenutzt | &nbsp;SN-003 | ")>
    Public Sub StockSerialNumberIndexSortsByKnownColumnsOnly(ByVal sOrder As String, ByVal sRows As String)
        ' The column SN9001 is accepted as one of the query's columns and gives the same order as
        ' SerialState DESC.
        Assert.Contains(sRows, msReport("StockSerialNumberIndex", "<cboOrder>" & sOrder & "</cboOrder><txtProductNumber>9002</txtProductNumber><txtProductNumberExt>ST-200</txtProductNumberExt>"))
    End Sub

    <Fact>
    Public Sub StockSerialNumberTraceAllShowsMovementsOfAllSerials()
        Dim sReport As String = msReport("StockSerialNumberTraceAll", msProducts)
        Assert.Contains("Artikelnummer: ST-200; Seriennummer: SN-002" & vbLf & "Zugang | ", sReport)
        Assert.Contains(" | ST Hauptlager | " & vbLf & "Abgang | ", sReport)
    End Sub

    <Fact>
    Public Sub StockWarehouseListShowsStockPerWarehouse()
        Dim sReport As String = msReport("StockWarehouseList", msProducts)
        Assert.Contains("Lagerort: ST Hauptlager" & vbLf & "ST-100 | Schraube | 10 Stk | Stk" & vbLf & "ST-200 | Messgeraet | 1 Stk | Stk" & vbLf & "ST-300 | Farbe | 30 l | l" & vbLf & "Lagerort: ST Nebenlager", sReport)
    End Sub

    <Fact>
    Public Sub WarehouseDevicesListsDevicesOrTheirStock()
        Assert.Contains("ST Regal A | Regal | ST Hauptlager | ST Hauptlager", msReport("WarehouseDevices", "<txtWarehouseDeviceFromExt>ST</txtWarehouseDeviceFromExt><txtWarehouseDeviceToExt>SU</txtWarehouseDeviceToExt>"))
        ' With chkShowProducts ticked, the report lists the stock held in the device: 4 Stk of
        ' ST-100.
        Assert.Contains("ST-100 | Schraube | 4 Stk | Stk", msReport("WarehouseDevices", "<chkShowProducts>-1</chkShowProducts><txtWarehouseDeviceFromExt>ST</txtWarehouseDeviceFromExt><txtWarehouseDeviceToExt>SU</txtWarehouseDeviceToExt>" & msProducts))
    End Sub

    <Fact>
    Public Sub WarehouseValuationValuesStockOfTheDivisionsWarehouses()
        Dim sReport As String = msReport("WarehouseValuation", "<chkAllDivisions>-1</chkAllDivisions><cboValuationType>0</cboValuationType>" & msProducts)
        ' Only ST Hauptlager and ST Regal A are valued: 125 + 4 × 2.5 = 135 for the grand total.
        Assert.Contains("Lagerort: ST Hauptlager" & vbLf & "ST-100 | Schraube | 10 Stk | Stk | 2.5000 | 25.0000" & vbLf & "ST-200 | Messgeraet | 1 Stk | Stk | 100.0000 | 100.0000" & vbLf & " | Summe |  |  |  | 125.0000", sReport)
        Assert.DoesNotContain("ST Nebenlager", sReport)
        Assert.Contains(" | Gesamtsumme |  |  |  | 135.0000", sReport)

        ' Without zero stock (cboShowZeroStock 1), ST-200's empty line in ST Regal A is left out, though
        ' ST-200 has stock in another warehouse; the one line left, at one per page, is one page.
        Dim oSession As HttpSessionStateContainer = goLoggedInSession()
        ' Sets the report page size of this session's client to one row; the key is "PageSize"
        ' followed by the enum's number.
        ClientValues.gbSetClientValue(CType(LoginPageTests.gvntSessionValue(oSession, "ClientInfo"), ClientInfo), "PageSize" & CInt(Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReport), 1)
        ' A zero-quantity row for ST-200 (stock main 9002) in warehouse 9003; the Finally block
        ' removes it again so other tests do not see it.
        gInsert(moCore.oClientInfo, "tdStockWarehouses", "StockWarehouseID, StockMainID, WarehouseID, VariantID, WarehouseQuantity, WarehouseUnit", 9091, 9002, 9003, 0, 0, "Stk")
        Try
            ' Only ST Regal A, zero stock hidden, sorted by product number in descending order.
            sReport = msReport("WarehouseValuation", "<chkAllDivisions>-1</chkAllDivisions><cboValuationType>0</cboValuationType><cboShowZeroStock>1</cboShowZeroStock><txtWarehouseFromExt>ST Regal A</txtWarehouseFromExt><txtWarehouseToExt>ST Regal A</txtWarehouseToExt><cboOrder>p.ProductNumber DESC</cboOrder>" & msProducts, oSession)
            Assert.Contains("ST-100 | Schraube | 4 Stk", sReport)
            Assert.DoesNotContain("Messgeraet", sReport)
            Assert.Contains("Seite 1 / 1", sReport)
        Finally
            DataParams.glParamExecute(moCore.oClientInfo, "DELETE FROM tdStockWarehouses WHERE StockWarehouseID=9091", glDataSourceCustomer)
        End Try
    End Sub

    <Fact>
    Public Sub StockProductListShowsStockPerProductWithTotal()
        Dim sReport As String = msReport("StockProductList", msProducts)
        ' 10 + 5 + 4 = 19 Stk over the three warehouses.
        Assert.Contains("Artikelnummer: ST-100; Matchcode: Schraube" & vbLf & "ST Hauptlager | 10 Stk | Stk" & vbLf & "ST Nebenlager | 5 Stk | Stk" & vbLf & "ST Regal A | 4 Stk | Stk" & vbLf & "Gesamt | 19 Stk | Stk", sReport)
    End Sub

    <Fact>
    Public Sub StockChargeTraceShowsMovementsPerBatch()
        Dim sReport As String = msReport("StockChargeTrace", "<txtProductNumber>9003</txtProductNumber><txtProductNumberExt>ST-300</txtProductNumberExt><cboSerialState>0</cboSerialState>")
        Assert.Contains("Charge: Charge C1; Status: Auf Lager" & vbLf & "Zugang | ", sReport)
        Assert.Contains(" | 20 | 0 | l | ST Hauptlager", sReport)
    End Sub

    ' Sub-warehouses: a warehouse range with chkSubWarehouses takes in the warehouses below it (the rack of
    ' ST Hauptlager), a range without warehouses shows no rows.
    <Theory>
    <InlineData("-1", "ST Hauptlager", "Lagerort: ST Regal A")>
    <InlineData("", "ST Hauptlager", "Lagerort: ST Hauptlager")>
    <InlineData("-1", "ST Keines", "Keine Daten vorhanden.")>
    Public Sub StockWarehouseListWithSubWarehouses(ByVal sSub As String, ByVal sWarehouse As String, ByVal sShown As String)
        Dim sReport As String = msReport("StockWarehouseList", "<chkSubWarehouses>" & sSub & "</chkSubWarehouses><txtWarehouseFromExt>" & sWarehouse & "</txtWarehouseFromExt><txtWarehouseToExt>" & sWarehouse & "</txtWarehouseToExt>" & msProducts)
        Assert.Contains(sShown, sReport)
        ' Without sub-warehouses, the rack below ST Hauptlager must not appear at all.
        If sSub = "" Then Assert.DoesNotContain("ST Regal A", sReport)
    End Sub

    ' "Only not expired" ticked leaves the expired batch's 5 Stk out, unticked counts them.
    <Theory>
    <InlineData("-1", "10 Stk")>
    <InlineData("", "15 Stk")>
    Public Sub StockWarehouseListOnlyNotExpired(ByVal sOnlyNotExpired As String, ByVal sShown As String)
        ' Ticked counts only batch X1 (10); unticked adds expired X2 (10 + 5 = 15).
        Dim sReport As String = msReport("StockWarehouseList", "<chkOnlyNotExpired>" & sOnlyNotExpired & "</chkOnlyNotExpired><txtProductFromExt>SX-1</txtProductFromExt><txtProductToExt>SX-1</txtProductToExt>")
        Assert.Contains("SX-1 | Kiste | " & sShown & " | ", sReport)
    End Sub

    ' In the stock unit (LME) a product without one shows its base unit.
    <Fact>
    Public Sub StockUnitFallsBackToBaseUnit()
        ' SX-1 has no stock unit, so the CountingList in LME shows its base unit Stk.
        Assert.Contains("SX-1 | Kiste |  | Stk", msReport("CountingList", "<txtInventory>9401</txtInventory><chkShowInLME>-1</chkShowInLME>"))
        Assert.Contains(" | 3 | Stk | ", msReport("SessionPosList", "<chkAllDivisions>-1</chkAllDivisions><cboUnitType>LME</cboUnitType><txtProductFromExt>SX-1</txtProductFromExt><txtProductToExt>SX-1</txtProductToExt>"))
    End Sub

    ' 2 Kart counted are the 24 Stk booked: the valuation footers total them in base units as the rows
    ' do, and the difference list has no difference to show.
    <Fact>
    Public Sub CountedInventoryUnitConvertedInTotalsAndDifferences()
        ' Book 24 Stk × 1 = 24, and the counted 2 Kart become 24 Stk × 1 = 24, so the difference
        ' is 0.
        Assert.Contains(vbLf & "Summe: |  |  |  |  | 24.0000 |  |  | 24.0000 | 0.0000", msReport("ValuationList", "<cboInventory>9401</cboInventory>"))
        ' With no difference left, only differences shown yields the empty-report message.
        Assert.Contains("Keine Daten vorhanden.", msReport("DifferencyList", "<txtInventory>9401</txtInventory><cboUnitType>SystemUnit</cboUnitType><chkShowOnlyDifferences>-1</chkShowOnlyDifferences>"))
    End Sub

    ' The batch trace without a stock state shows every batch.
    <Fact>
    Public Sub StockChargeTraceWithoutStateShowsAllBatches()
        Assert.Contains("Charge: Charge C2", msReport("StockChargeTrace", "<txtProductNumber>9003</txtProductNumber><txtProductNumberExt>ST-300</txtProductNumberExt>"))
    End Sub

    ' A selection without rows shows the report's own message instead of a table.
    <Theory>
    <InlineData("StockChargeIndex", "<txtProductNumber>9001</txtProductNumber>", "Sie müssen einen Artikel angeben")>
    <InlineData("StockSerialNumberIndex", "", "Sie müssen eine gültige Artikelnummer angeben.")>
    <InlineData("StockSerialNumberTrace", "<txtProductNumber>9001</txtProductNumber>", "Seriennummer")>
    <InlineData("CountingProtocol", "<txtInventory>9999</txtInventory>", "Keine Daten vorhanden.")>
    Public Sub EmptySelectionShowsMessage(ByVal sReport As String, ByVal sParams As String, ByVal sMessage As String)
        Dim sHtml As String = msReport(sReport, sParams)
        Assert.Contains(sMessage, sHtml)
        Assert.DoesNotContain("<table", sHtml)
    End Sub

    ' Page counts count the rows the bodies show (grouped rows, not joined rows): five movement rows at
    ' two per page are three pages, the third holding the last row.
    <Fact>
    Public Sub PageCountMatchesGroupedBodyRows()
        Dim oSession As HttpSessionStateContainer = goLoggedInSession()
        ' Page size 2: five movement rows make three pages, and page 3 holds only the fifth row
        ' (Charge C2).
        ClientValues.gbSetClientValue(CType(LoginPageTests.gvntSessionValue(oSession, "ClientInfo"), ClientInfo), "PageSize" & CInt(Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReport), 2)
        Dim sReport As String = msReport("MovementList", "<chkAllDivisions>-1</chkAllDivisions><cboUnitType>BME</cboUnitType>" & msProducts, oSession, 3)
        Assert.Contains("Seite 3 / 3", sReport)
        Assert.Contains("Charge C2", sReport)
        Assert.DoesNotContain("Zugang | ST-100", sReport)
    End Sub

    ' A group that ends with a page gets its footer on that page: ST-100's three warehouses fill page 1
    ' of three rows, its total closes it.
    <Fact>
    Public Sub GroupFooterClosesGroupEndingWithThePage()
        Dim oSession As HttpSessionStateContainer = goLoggedInSession()
        ' Page size 3: ST-100's three warehouse rows fill page 1 together with their total; the
        ' remaining rows make page 2.
        ClientValues.gbSetClientValue(CType(LoginPageTests.gvntSessionValue(oSession, "ClientInfo"), ClientInfo), "PageSize" & CInt(Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReport), 3)
        Dim sReport As String = msReport("StockProductList", msProducts, oSession, 1)
        Assert.Contains("ST Regal A | 4 Stk | Stk" & vbLf & "Gesamt | 19 Stk | Stk", sReport)
        Assert.Contains("Seite 1 / 2", sReport)
    End Sub

    ' A ReportClause handler registered for the report may narrow its selection.
    <Fact>
    Public Sub WarehouseValuationClauseFromEventHandler()
        Dim oClientInfo As ClientInfo = moCore.oClientInfo
        ' Registers ReportClauseHandler for publisher ReportClause and event WarehouseValuation,
        ' marked active with -1; it is deleted in Finally.
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active) VALUES (90201, 'ReportClause', 'WarehouseValuation', 'dorrador.Tests', 'dorrador.Tests.ReportClauseHandler', 1, -1)", glDataSourceSystem)
        Try
            Dim sReport As String = msReport("WarehouseValuation", "<Report>WarehouseValuation</Report><chkAllDivisions>-1</chkAllDivisions><cboValuationType>0</cboValuationType>" & msProducts)
            Assert.Contains("ST-200 | Messgeraet", sReport)
            Assert.DoesNotContain("ST-100 | Schraube", sReport)
        Finally
            DataParams.glParamExecute(oClientInfo, "DELETE FROM tsSysEvents WHERE EventID=90201", glDataSourceSystem)
        End Try
    End Sub

    ' Records withheld from the user (tsEntityPermissions) leave the report.
    <Fact>
    Public Sub DeniedMovementTypeIsLeftOut()
        Dim oClientInfo As ClientInfo = moCore.oClientInfo
        ' Withholds movement type 9002 from the current user, which removes the "Abgang" rows; the
        ' row is deleted in Finally.
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tsEntityPermissions (EntityName, UserName, RecordID) VALUES ('StockMovementTypes', @p0, 9002)", glDataSourceSystem, oClientInfo.oClientProperties.sCurrentUser)
        Try
            Dim sReport As String = msReport("MovementList", "<chkAllDivisions>-1</chkAllDivisions><cboUnitType>BME</cboUnitType>" & msProducts)
            Assert.Contains("Zugang | ST-100", sReport)
            Assert.DoesNotContain("Abgang", sReport)
        Finally
            DataParams.glParamExecute(oClientInfo, "DELETE FROM tsEntityPermissions WHERE EntityName='StockMovementTypes' AND RecordID=9002", glDataSourceSystem)
        End Try
    End Sub

    ' Without a login the page refuses; an unregistered report is not found.
    <Fact>
    Public Sub ReportPageNeedsLoginAndRegisteredReport()
        ' A fresh session without login gets an answer that points to login.aspx.
        Assert.Contains("login.aspx", LoginPageTests.gsRunPage(New ReportPage, "report.aspx", "Report=CountingList", LoginPageTests.goNewSession()))
        Assert.Contains("Bericht nicht gefunden: NoSuchReport", LoginPageTests.gsRunPage(New ReportPage, "report.aspx", "Report=NoSuchReport", goLoggedInSession()))
    End Sub

    <Theory>
    <InlineData("WWS4", True)>
    <InlineData("CRM512", False)>
    <InlineData("XYZ1", False)>
    Public Sub EditionsOfTheUser(ByVal sEdition As String, ByVal bGranted As Boolean)
        ' With the seed alone, no edition is granted. With "WWS8191,CRM511", WWS4 is expected to
        ' pass, while CRM512 and XYZ1 are not.
        Assert.False(Sys.Permissions.Editions.gbCheckUserEditions(moCore.oClientInfo, sEdition))   ' the seed grants none
        moCore.gWithEditions("WWS8191,CRM511", Sub() Assert.Equal(bGranted, Sys.Permissions.Editions.gbCheckUserEditions(moCore.oClientInfo, sEdition)))
    End Sub
End Class

''' <summary>Narrows a report's clause to product ST-200 (event ReportClause).</summary>
Public Class ReportClauseHandler
    Implements Sys.Main.ISysEvents2

    ''' <summary>
    ''' Reads the Clause property of the DynamicObject passed as oParam, ANDs the product condition
    ''' onto it and writes it back. The alias p must match the report's SQL. OnBefore and OnInfo do
    ''' nothing.
    ''' </summary>
    Public Sub OnAfter(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bError As Boolean, ByRef sMsg As String) Implements Sys.Main.ISysEvents2.OnAfter
        Dim oDyn As Sys.Tools.DynamicObject = CType(oParam, Sys.Tools.DynamicObject)
        oDyn.Prop("Clause") = DataTools.gsClauseAnd(oDyn.sProp("Clause"), "p.ProductNumber='ST-200'")
    End Sub

    Public Sub OnBefore(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bCancel As Boolean, ByRef sMsg As String) Implements Sys.Main.ISysEvents2.OnBefore
    End Sub

    Public Sub OnInfo(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef sMsg As String) Implements Sys.Main.ISysEvents2.OnInfo
    End Sub
End Class
