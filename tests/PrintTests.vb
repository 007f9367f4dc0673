Imports System.Collections.Specialized
Imports dorrador.Sys.Data
Imports Xunit

''' <summary>Part 001: orders, reminders and custom reports printed as HTML (print.aspx, reportprintchoice.aspx).</summary>
<Collection("Core")>
Public Class PrintTests
    ''' <summary>
    ''' Fixture of the Core collection. xUnit runs the tests of one collection one after another, so
    ''' the fixed 9xxx IDs used here don't collide between tests.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    ''' <summary>
    ''' Also built by PrintFormAndDocumentTests, which calls the Friend builders below.
    ''' </summary>
    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    Private Sub mExec(ByVal sSQL As String, ByVal ParamArray avValues() As Object)
        DataParams.glParamExecute(moCore.oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceDefault, avValues)
    End Sub

    ''' <summary>A reminder for customer K-9001 with two open invoices (ReminderID 9001).</summary>
    Friend Sub mMakeReminder()
        ' Each reminder row is deleted before it is inserted, so any test can call this first and
        ' always gets the same data, whatever earlier tests changed.
        mExec("DELETE FROM tdReminderResults WHERE ReminderID=9001")
        mExec("DELETE FROM tdReminderResultsPos WHERE ReminderID=9001")
        mExec("DELETE FROM tdReminderBatches WHERE BatchID=9001")
        mExec("DELETE FROM tdReminderLevels WHERE LevelID=9001")
        mExec("DELETE FROM tdReminderConditions WHERE ConditionID=9001")
        mExec("DELETE FROM tdReminderTexts WHERE LevelID=9001")
        mExec("DELETE FROM tdAddresses WHERE AddressID=9001")
        mExec("DELETE FROM tdCustomers WHERE CustomerID=9001")
        ' The address carries language D, matching the reminder texts, and the Email that the mail
        ' test expects as MailTo.
        mExec("INSERT INTO tdAddresses (AddressID, Name1, Street, PostalCode, City, Country, Language, Email) VALUES (9001, @p0, @p1, '8000', @p2, 'CH', 'D', 'buchhaltung@muster.example')", "Muster AG", "Bahnhofstrasse 1", "Zürich")
        mExec("INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID) VALUES (9001, 'K-9001', 9001)")
        mExec("INSERT INTO tdReminderBatches (BatchID, ProcessDate, UserName, IncomingPaymentsDate) VALUES (9001, @p0, 'ADMIN', @p0)", New Date(2026, 3, 2))
        mExec("INSERT INTO tdReminderLevels (LevelID, PaymentPeriod, ReminderCondition) VALUES (9001, 10, 9001)")
        mExec("INSERT INTO tdReminderConditions (ConditionID, InterestRate) VALUES (9001, 5)")
        mExec("INSERT INTO tdReminderTexts (LevelID, Language, GeneralFormOfAddress, Title, Prolog, Epilog) VALUES (9001, 'D', 'Sehr geehrte Damen und Herren', '1. Mahnung', @p0, @p1)", "Folgende Rechnungen sind offen:", "Freundliche Grüsse")
        ' The sums give the open amount the print shows: 1000 invoiced − 400 paid + 12 interest +
        ' 5 fee = 617.
        mExec("INSERT INTO tdReminderResults (ReminderID, BatchID, CustomerID, LevelID, CurrUnit, SumInvoiced, SumPayed, SumInterest, ReminderFee, Language) VALUES (9001, 9001, 9001, 9001, 'CHF', 1000, 400, 12, 5, 'D')")
        ' The first invoice has 700 invoiced and 400 paid, so 300 is open, with interest 8. The
        ' next row adds 300 open with interest 4, making the 12 in SumInterest.
        mExec("INSERT INTO tdReminderResultsPos (ReminderID, ReminderLevel, DueDate, InterestDays, Invoiced, Payed, OpenItemNr, DocumentDate, Interest, DocumentNr) VALUES (9001, 9001, @p0, 30, 700, 400, 'OP-1', @p1, 8, 'RE-1001')", New Date(2026, 1, 31), New Date(2026, 1, 1))
        mExec("INSERT INTO tdReminderResultsPos (ReminderID, ReminderLevel, DueDate, InterestDays, Invoiced, Payed, OpenItemNr, DocumentDate, Interest, DocumentNr) VALUES (9001, 9001, @p0, 10, 300, 0, 'OP-2', @p1, 4, 'RE-1002')", New Date(2026, 2, 20), New Date(2026, 2, 1))
    End Sub

    <Fact>
    Public Sub PrintPageRendersReminder()
        mMakeReminder()
        ' Form 2 is the reminder form, also used by the other reminder tests.
        Dim sHTML As String = dorrador.Web.PrintPage.gsRender(moCore.oClientInfo, New NameValueCollection From {{"Type", "Reminder"}, {"ID", "9001"}, {"FormID", "2"}})
        Assert.Contains("Muster AG", sHTML)
        Assert.Contains("RE-1001", sHTML)
        Assert.Contains("RE-1002", sHTML)
        Assert.Contains("1. Mahnung", sHTML)
        ' This is 617 = 1000 − 400 + 12 + 5 from the reminder result row.
        Assert.Contains("617", sHTML)
        ' Both positions fit on one page.
        Assert.Contains("Seite 1 von 1", sHTML)
    End Sub
    ''' <summary>Custom reports 9101 (no group) and 9102 (group 9100) in the menu; 9103 (group 9100) and 9104 (no group) are granted to another user only.</summary>
    Private Sub mMakeMenuReports()
        ' Clears the whole range 9100–9199 and its approvals under entity 1001, so every run
        ' starts with exactly the four reports below.
        mExec("DELETE FROM tdCustomReports WHERE ReportID BETWEEN 9100 AND 9199")
        mExec("DELETE FROM tdCustomReportGroups WHERE CustomReportGroupID=9100")
        mExec("DELETE FROM tsSecItemApprovals WHERE EntityID=1001 AND ItemID BETWEEN 9100 AND 9199")
        mExec("INSERT INTO tdCustomReportGroups (CustomReportGroupID, CustomReportGroupDesc) VALUES (9100, 'Lagerberichte')")
        ' CreateMenu -1 (True) puts the report in the menu. CustomReportGroup 0 places it directly
        ' under the custom reports node.
        mExec("INSERT INTO tdCustomReports (ReportID, ReportDesc, DataSourceType, FormID, CreateMenu, CustomReportGroup) VALUES (9101, 'Umsatzliste', 1, 3, -1, 0)")
        mExec("INSERT INTO tdCustomReports (ReportID, ReportDesc, DataSourceType, FormID, CreateMenu, CustomReportGroup) VALUES (9102, 'Inventurliste', 1, 3, -1, 9100)")
        mExec("INSERT INTO tdCustomReports (ReportID, ReportDesc, DataSourceType, FormID, CreateMenu, CustomReportGroup) VALUES (9103, 'Geheimliste', 1, 3, -1, 9100)")
        ' An approval row for OTHER alone limits 9103 to that user. ADMIN, the user the fixture
        ' runs as, must not see it.
        mExec("INSERT INTO tsSecItemApprovals (EntityID, ItemID, UserName, UserType, Permission) VALUES (1001, 9103, 'OTHER', 0, 1)")
        mExec("INSERT INTO tdCustomReports (ReportID, ReportDesc, DataSourceType, FormID, CreateMenu, CustomReportGroup) VALUES (9104, 'Lohnliste', 1, 3, -1, 0)")
        mExec("INSERT INTO tsSecItemApprovals (EntityID, ItemID, UserName, UserType, Permission) VALUES (1001, 9104, 'OTHER', 0, 1)")
    End Sub

    Private Function mcolMenuNodes(ByVal sParentNodeID As String) As List(Of String)
        ' The menu is asked for through the system event Menu/GetNodes. The parameter object
        ' carries the parent node ID and an empty collection that the handlers fill.
        Dim oParam As New dorrador.Sys.Tools.DynamicObject
        Dim colNodes As New dorrador.Sys.Tools.Collection
        oParam.Prop("ParentNodeID") = sParentNodeID
        oParam.Prop("Nodes") = colNodes
        ' An empty ParentNodeID asks for the root level.
        dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(moCore.oClientInfo, "Menu", "GetNodes", "", oParam)
        Dim colIDs As New List(Of String)
        For Each oNode As dorrador.FrontendSystem.AspTools.AspTreeViewNode In colNodes
            ' Each node is flattened to ID|Text|Data so asserts can compare plain strings. Group
            ' nodes have empty Data.
            colIDs.Add(oNode.sID & "|" & oNode.sText & "|" & oNode.sData)
        Next
        Return colIDs
    End Function

    <Fact>
    Public Sub MenuTreeListsPermittedCustomReports()
        mMakeMenuReports()
        ' The trailing | shows that the root node of the custom reports has empty Data.
        Assert.Contains("MIS_CustomReports|Eigene Berichte|", mcolMenuNodes(""))
        Dim colLevel1 As List(Of String) = mcolMenuNodes("MIS_CustomReports")
        Assert.Contains("MIS_CustomReportGroup_9100|Lagerberichte|", colLevel1)
        ' A report node's Data joins three fields with $;$: the page URL with ReportID, a key
        ' named after the report, and 0.
        Assert.Contains("MIS_CustomReport_9101|Umsatzliste|System/CustomReporting/reportprintchoice.aspx?ReportID=9101$;$CustomReportPrintChoice_9101$;$0", colLevel1)
        ' Report 9104 sits at the same level as 9101 but is granted to OTHER only, so it must be
        ' missing.
        Assert.DoesNotContain(colLevel1, Function(sNode) sNode.StartsWith("MIS_CustomReport_9104|"))
        ' Equal with a one-item list proves that 9103, in the same group, is dropped, not just
        ' that 9102 is present.
        Assert.Equal(New List(Of String) From {"MIS_CustomReport_9102|Inventurliste|System/CustomReporting/reportprintchoice.aspx?ReportID=9102$;$CustomReportPrintChoice_9102$;$0"},
                     mcolMenuNodes("MIS_CustomReportGroup_9100"))
    End Sub

    <Fact>
    Public Sub PrintPageSelectsThePrinter()
        mMakeReminder()
        ' All printer rows go, so only the row inserted next can match.
        mExec("DELETE FROM tdPrintFormPrinters")
        ' A row for form 0 serves as the fallback for any form, here form 2.
        mExec("INSERT INTO tdPrintFormPrinters (FormID, UserName, UserGroups, PrinterPath) VALUES (0, 'ADMIN', '', @p0)", "\\srv\laser1")
        Dim sHTML As String = dorrador.Web.PrintPage.gsRender(moCore.oClientInfo, New NameValueCollection From {{"Type", "Reminder"}, {"ID", "9001"}, {"FormID", "2"}})
        ' The path is written into a JavaScript string, with each backslash doubled: \\srv\laser1
        ' becomes \\\\srv\\laser1.
        Assert.Contains("SetDefaultPrinter('\\\\srv\\laser1')", sHTML)
    End Sub

    <Fact>
    Public Sub DirectPrintAsksTheServerForThePrinter()
        mMakeReminder()
        mExec("DELETE FROM tdPrintFormPrinters")
        ' This time the row belongs to form 2 itself.
        mExec("INSERT INTO tdPrintFormPrinters (FormID, UserName, UserGroups, PrinterPath) VALUES (2, 'ADMIN', '', @p0)", "\\srv\laser2")
        ' With Direct=1 the page asks the server for the printer at print time instead of
        ' embedding the path.
        Dim sHTML As String = dorrador.Web.PrintPage.gsRender(moCore.oClientInfo, New NameValueCollection From {{"Type", "Reminder"}, {"ID", "9001"}, {"FormID", "2"}, {"Direct", "1"}})
        Assert.Contains("var sFormID='2';", sHTML)
        Assert.Contains("function gsCallServerMethod(", sHTML)
        ' This is matched verbatim, including CRLF and 15 spaces of indentation, so the exact
        ' layout of the generated script is part of the check.
        Assert.Contains("printformprintersdetailsprocess.aspx?Cmd=GetPrinterPath' + " & vbCrLf & "               '&FormID=' + sFormID", sHTML)
        ' The process page runs with a logged-in session. Its answer is ";" followed by the path
        ' of the form-2 row.
        Assert.Equal(";\\srv\laser2", LoginPageTests.gsRunPage(New dorrador.Web.PrintFormPrintersPage, "printformprintersdetailsprocess.aspx", "Cmd=GetPrinterPath&FormID=2", StockReportTests.goLoggedInSession()))
    End Sub

    ''' <summary>Printer lookup order: user row, group row, '*' row of the form, then the same rows of form 0.</summary>
    <Theory>
    <InlineData("2:ADMIN:,2::PRN,2:*:,0:ADMIN:,0:*:", "2:ADMIN:")>
    <InlineData("2::PRN,2:*:,0:ADMIN:,0:*:", "2::PRN")>
    <InlineData("2:*:,0:ADMIN:,0:*:", "2:*:")>
    <InlineData("0:ADMIN:,0::PRN,0:*:", "0:ADMIN:")>
    <InlineData("0::PRN,0:*:", "0::PRN")>
    <InlineData("0:*:,3:ADMIN:", "0:*:")>
    <InlineData("3:ADMIN:", "")>
    Public Sub PrinterPathLookupOrder(ByVal sRows As String, ByVal sExpected As String)
        ' Starts from no printer rows and a PRN group whose only member is ADMIN, so a group row
        ' means a row for PRN.
        mExec("DELETE FROM tdPrintFormPrinters")
        mExec("DELETE FROM tsUserGroupMembers WHERE UserGroup='PRN'")
        mExec("INSERT INTO tsUserGroupMembers (UserGroup, MemberName, MemberType) VALUES ('PRN', 'ADMIN', 0)")
        For Each sRow As String In sRows.Split(","c)
            Dim asParts As String() = sRow.Split(":"c)
            ' Each row is written as FormID:UserName:UserGroups and stored as its own PrinterPath,
            ' so the returned path names the row that won. For example, "2::PRN" is form 2, no
            ' user, group PRN.
            mExec("INSERT INTO tdPrintFormPrinters (FormID, UserName, UserGroups, PrinterPath) VALUES (@p0, @p1, @p2, @p3)", CInt(asParts(0)), asParts(1), asParts(2), sRow)
        Next
        ' The lookup is for form 2 and ADMIN. In the last case only a form-3 row exists, nothing
        ' matches, and the result is "".
        Assert.Equal(sExpected, dorrador.FrontendApp.Print.PrintFormPrinter.msGetPrinterPath(moCore.oClientInfo, 2, "ADMIN"))
    End Sub

    ''' <summary>A user in no group gets the '*' row of the form, not another user's own row.</summary>
    <Fact>
    Public Sub PrinterPathOfAUserWithoutGroups()
        mExec("DELETE FROM tdPrintFormPrinters")
        ' OTHER's own row names a different user and must be passed over.
        mExec("INSERT INTO tdPrintFormPrinters (FormID, UserName, UserGroups, PrinterPath) VALUES (2, 'OTHER', '', 'PRN-OTHER')")
        mExec("INSERT INTO tdPrintFormPrinters (FormID, UserName, UserGroups, PrinterPath) VALUES (2, '*', '', 'PRN-ALL')")
        Assert.Equal("PRN-ALL", dorrador.FrontendApp.Print.PrintFormPrinter.msGetPrinterPath(moCore.oClientInfo, 2, "NOGROUP"))
    End Sub
    <Fact>
    Public Sub ReminderIsFiledAsDocument()
        mMakeReminder()
        ' Form 2, filed into document storage, from where the content is read back below.
        Dim lDocID As Integer = dorrador.FrontendApp.Print.ToolFunctions.glCreateOrderDocument(moCore.oClientInfo, 9001, 2, dorrador.FrontendApp.Print.ToolFunctions.wfEnumOrderType.Reminder)
        ' The document description is the Title of the reminder text for level 9001.
        Assert.Equal("1. Mahnung", DataParams.gvntGetParamValue(moCore.oClientInfo, "SELECT DocumentDesc FROM tdDocuments WHERE DocumentID=@p0", 0, "", lDocID))
        ' The stored bytes are the rendered HTML, decoded here as UTF-8.
        Dim sHTML As String = Text.Encoding.UTF8.GetString(dorrador.Sys.Document.DocStorage.galGetBinaryData(moCore.oClientInfo, lDocID))
        Assert.Contains("RE-1002", sHTML)
    End Sub

    <Fact>
    Public Sub ReminderIsSavedAsMailToTheCustomer()
        mMakeReminder()
        ' True and the subject Mahnung are passed as given. The returned MailID must be positive
        ' for a stored mail.
        Dim lMailID As Integer = dorrador.FrontendApp.Print.ToolFunctions.glSendOrderMail(moCore.oClientInfo, 9001, 2, dorrador.FrontendApp.Print.ToolFunctions.wfEnumOrderType.ofrmReminder, True, "Mahnung")
        Assert.True(lMailID > 0)
        Dim rs As Recordset = DataParams.grsGetParamRecordset(moCore.oClientInfo, "SELECT MailTo, MailFrom, Subject, Body, MailState FROM tdMails WHERE MailID=@p0", 0, lMailID)
        ' MailTo is the Email of address 9001, the reminder customer's address.
        Assert.Equal("buchhaltung@muster.example", rs("MailTo").sValue)
        Assert.Equal("admin@company.example", rs("MailFrom").sValue)
        ' The sender comes from the fixture's settings, and the mail is stored with state Offen.
        Assert.Equal("Offen", rs("MailState").sValue)
        ' The body holds the rendered reminder, so an invoice number shows up in it.
        Assert.Contains("RE-1001", rs("Body").sValue)
    End Sub

    <Fact>
    Public Sub ServerPrintGoesThroughTheWebTransfer()
        Dim oContent As New dorrador.Sys.Tools.FastString
        oContent.bAppend("<html><body>Druckauftrag</body></html>")
        ' With web as the target, the file goes into the web transfer table tsServerPrintWeb. The
        ' returned name is what the transfer hands out next.
        Dim sName As String = dorrador.FrontendApp.Print.ToolFunctions.gsCreateServerPrintFile(moCore.oClientInfo, oContent, "ServerPrintX.htm", "web")
        Dim sFileName As String = ""
        Dim abyContent As Byte() = Nothing
        Dim lFileID As Integer
        ' Name, content and FileID come back through the ByRef arguments. The file just created
        ' must be the one pending for this user.
        Assert.True(dorrador.FrontendApp.Print.ToolFunctions.gbGetNewPrintFile(moCore.oClientInfo, sFileName, abyContent, lFileID))
        Assert.Equal(sName, sFileName)
        Assert.Contains("Druckauftrag", Text.Encoding.UTF8.GetString(abyContent))
        ' While a file of the user is in transfer, no other one is handed out.
        Assert.False(dorrador.FrontendApp.Print.ToolFunctions.gbGetNewPrintFile(moCore.oClientInfo, sFileName, abyContent, lFileID))
        ' Marking the file submitted sets its Submitted column to 1.
        dorrador.FrontendApp.Print.ToolFunctions.gSetFileSubmitted(moCore.oClientInfo, lFileID)
        Assert.Equal(1, CInt(DataParams.gvntGetParamValue(moCore.oClientInfo, "SELECT Submitted FROM tsServerPrintWeb WHERE FileID=@p0", 0, 0, lFileID)))
        ' After submission nothing is pending any more, so again no file is handed out.
        Assert.False(dorrador.FrontendApp.Print.ToolFunctions.gbGetNewPrintFile(moCore.oClientInfo, sFileName, abyContent, lFileID))
    End Sub

    <Fact>
    Public Sub ServerPrintFileAndInfoFileAreWritten()
        Dim sFolder As String = IO.Path.Combine(moCore.sDataFolder, "serverprint")
        Dim oContent As New dorrador.Sys.Tools.FastString
        oContent.bAppend("<html><body>Etikett</body></html>")
        ' With a real folder and False, the HTML is written there and its full path is returned.
        Dim sFile As String = dorrador.FrontendApp.Print.ToolFunctions.gsCreateServerPrintFile(moCore.oClientInfo, oContent, "Label.htm", sFolder, False)
        Assert.Contains("Etikett", IO.File.ReadAllText(sFile))
        ' The info file wraps the printer path and passes the params XML unchanged inside Params.
        Dim sInfo As String = dorrador.FrontendApp.Print.ToolFunctions.gsCreateServerPrintInfoFile(moCore.oClientInfo, sFile, "\\srv\etiketten", "<Copies>2</Copies>")
        Assert.Equal("<ServerPrint><PrinterPath>\\srv\etiketten</PrinterPath><Params><Copies>2</Copies></Params></ServerPrint>", IO.File.ReadAllText(sInfo))
    End Sub
    ''' <summary>Sales order 9201 (type 9201 "Rechnung") of customer 9001 with two positions; purchase order 9301 of supplier 9301.</summary>
    Friend Sub mMakeOrders()
        ' Reuses the reminder builder for customer 9001 and address 9001, which the sales order
        ' prints.
        mMakeReminder()
        mExec("DELETE FROM tdSalesOrders WHERE OrderID=9201")
        mExec("DELETE FROM tdSalesOrderPos WHERE OrderID=9201")
        mExec("DELETE FROM tdSalesOrderTypes WHERE OrderType=9201")
        ' The CHF row is recreated so its sign Fr. is known for the "Total Fr." checks.
        mExec("DELETE FROM tdCurrencies WHERE CurrUnit='CHF'")
        mExec("INSERT INTO tdCurrencies (CurrUnit, CurrDesc, CurrSign) VALUES ('CHF', 'Franken', 'Fr.')")
        mExec("INSERT INTO tdSalesOrderTypes (OrderType, OrderTypeDesc, StateOutput) VALUES (9201, 'Rechnung', 0)")
        ' OrderSum 250 matches the positions: 100 × 1.5 = 150 plus 50 × 2 = 100.
        mExec("INSERT INTO tdSalesOrders (OrderID, OrderNumber, OrderType, OrderState, CustomerID, CustomerNumber, CurrUnit, HeaderText, OrderSum, BookingDate) VALUES (9201, 'R-9201', 9201, 1, 9001, 'K-9001', 'CHF', @p0, 250, @p1)", "Vielen Dank für Ihren Auftrag.", New Date(2026, 3, 5))
        mExec("INSERT INTO tdSalesOrderPos (OrderPosID, OrderID, PosNumber, PosType, ProductNumber, Name1, Quantity, Unit, Price, TaxKey, TaxRate) VALUES (9211, 9201, 1, 1, 'A-100', 'Schraube M8', 100, 'Stk', 1.5, 1, 8.1)")
        mExec("INSERT INTO tdSalesOrderPos (OrderPosID, OrderID, PosNumber, PosType, ProductNumber, Name1, Quantity, Unit, Price, TaxKey, TaxRate) VALUES (9212, 9201, 2, 1, 'A-200', 'Mutter M8', 50, 'Stk', 2, 1, 8.1)")
        mExec("DELETE FROM tdPurchaseOrders WHERE OrderID=9301")
        mExec("DELETE FROM tdPurchaseOrderPos WHERE OrderID=9301")
        mExec("DELETE FROM tdSuppliers WHERE SupplierID=9301")
        mExec("DELETE FROM tdAddresses WHERE AddressID=9301")
        mExec("INSERT INTO tdAddresses (AddressID, Name1, Street, PostalCode, City, Country, Language) VALUES (9301, 'Lieferant GmbH', 'Hafenweg 3', '4000', 'Basel', 'CH', 'D')")
        mExec("INSERT INTO tdSuppliers (SupplierID, SupplierNumber, AddressID) VALUES (9301, 'L-9301', 9301)")
        ' OrderSum 80 = 20 × 4 from the single position below. Type 2 is the purchase order type
        ' whose PrintForms PrintFormAndDocumentTests changes.
        mExec("INSERT INTO tdPurchaseOrders (OrderID, OrderNumber, OrderType, OrderState, SupplierID, CurrUnit, OrderSum, OrderDate, BookingDate) VALUES (9301, 'B-9301', 2, 1, 9301, 'CHF', 80, @p0, @p0)", New Date(2026, 3, 6))
        mExec("INSERT INTO tdPurchaseOrderPos (OrderPosID, OrderID, PosNumber, PosType, ProductID, Quantity, Unit, Price, PosText) VALUES (9311, 9301, '1', 1, 0, 20, 'Stk', 4, 'Blech 2mm')")
    End Sub

    <Theory>
    <InlineData("Sales", 9201, New String() {"Muster AG", "Bahnhofstrasse 1", "Rechnung R-9201", "Datum: 03/05/2026", "Vielen Dank", "A-100", "Schraube M8", "Mutter M8", "150.00", "100.00", "Total Fr. 250.00", "Seite 1 von 1"})>
    <InlineData("Purchase", 9301, New String() {"Lieferant GmbH", "Hafenweg 3", "Bestellung B-9301", "Blech 2mm", "80.00", "Total Fr. 80.00", "Seite 1 von 1"})>
    Public Sub PrintPageRendersOrder(ByVal sType As String, ByVal lOrderID As Integer, ByVal asExpected As String())
        mMakeOrders()
        ' Form 1 is used for both order kinds.
        Dim sHTML As String = dorrador.Web.PrintPage.gsRender(moCore.oClientInfo, New NameValueCollection From {{"Type", sType}, {"ID", CStr(lOrderID)}, {"FormID", "1"}})
        ' The expected strings include the line totals (150.00 and 100.00, or 80.00) and the order
        ' totals worked out in mMakeOrders.
        For Each sExpected As String In asExpected
            Assert.Contains(sExpected, sHTML)
        Next
        ' The page and its margins (form 1: left 2, right 1, top 1 cm) each in the one style attribute of their tag.
        Assert.Matches("<table style='[^']*width:21cm;height:29.7cm'[^>]*>", sHTML)
        ' \* matches the literal asterisk of height:*. [^'] keeps the whole match inside one
        ' quoted style attribute.
        Assert.Matches("<TD style='height:\*;[^']*padding-left:2cm;padding-right:1cm;padding-top:1cm;padding-bottom:0'[^>]*>", sHTML)
    End Sub

    ''' <summary>A position text in nested lower-case divs is measured and printed.</summary>
    <Fact>
    Public Sub PrintPageRendersPositionTextInNestedDivs()
        mMakeOrders()
        ' The text sits inside two nested lower-case div tags.
        mExec("UPDATE tdPurchaseOrderPos SET PosText=@p0 WHERE OrderPosID=9311", "<div><div>Blech 2mm</div></div>")
        Try
            Dim sHTML As String = dorrador.Web.PrintPage.gsRender(moCore.oClientInfo, New NameValueCollection From {{"Type", "Purchase"}, {"ID", "9301"}, {"FormID", "1"}})
            Assert.Contains("Blech 2mm", sHTML)
        Finally
            ' Puts back the text mMakeOrders writes, even when the assert fails.
            mExec("UPDATE tdPurchaseOrderPos SET PosText='Blech 2mm' WHERE OrderPosID=9311")
        End Try
    End Sub
    ''' <summary>Custom report 9401 (the stock counting list of part 002) with the difference list 9402 as its sub-report.</summary>
    Friend Const msInventoryParams As String = "<DlgParams><REPORT>CountingList</REPORT><txtInventory>9001</txtInventory><chkShowBalanceSystem>-1</chkShowBalanceSystem><cboUnitType>SystemUnit</cboUnitType></DlgParams>"

    Friend Sub mMakeCustomReports()
        ' stock.sql provides inventory 9001 and the products ST-100 and ST-200 that the reports
        ' list.
        TestData.gLoadOnce(moCore.oClientInfo, "stock.sql")
        mExec("DELETE FROM tdCustomReports WHERE ReportID IN (9401, 9402)")
        mExec("DELETE FROM tdCustomReportsSub WHERE ReportID=9401")
        ' DataSourceType 1 with a ReportingPage draws the report from that page. Form 3 gives the
        ' layout.
        mExec("INSERT INTO tdCustomReports (ReportID, ReportDesc, DataSourceType, ReportingPage, FormID, CreateMenu) VALUES (9401, 'Zählliste', 1, 'CountingList', 3, 0)")
        mExec("INSERT INTO tdCustomReports (ReportID, ReportDesc, DataSourceType, ReportingPage, FormID, CreateMenu) VALUES (9402, 'Differenzen', 1, 'DifferencyList', 3, 0)")
        ' Links 9402 as the sub-report of 9401, printed after the main report.
        mExec("INSERT INTO tdCustomReportsSub (ReportID, SubReportID) VALUES (9401, 9402)")
    End Sub

    <Fact>
    Public Sub PrintPageRendersCustomReport()
        mMakeCustomReports()
        ' No FormID is passed, so the report's own form applies.
        Dim sHTML As String = dorrador.Web.PrintPage.gsRender(moCore.oClientInfo, New NameValueCollection From {{"Type", "Report"}, {"ID", "9401"}, {"DlgParams", msInventoryParams}})
        Assert.Contains("Zählliste", sHTML)
        ' The selection line names each dialog field without its txt or chk prefix and shows -1 as
        ' ja.
        Assert.Contains("Inventory: 9001; ShowBalanceSystem: ja", sHTML)
        ' Product ST-200 must come before the text Messgeraet.
        Assert.Matches("ST-200(.|\n)*Messgeraet", sHTML)
        Assert.Contains("Seite 1 von 1", sHTML)
    End Sub

    <Fact>
    Public Sub ReportPrintChoiceRendersReportWithSubReport()
        mMakeCustomReports()
        ' ReportPrintChoice takes ReportID instead of Type and ID.
        Dim sHTML As String = dorrador.Web.ReportPrintChoicePage.gsRender(moCore.oClientInfo, New NameValueCollection From {{"ReportID", "9401"}, {"DlgParams", msInventoryParams}})
        ' The order must be: main title, a product, the sub-report title Inventurdifferenzen, then
        ' the product again.
        Assert.Matches("Zählliste(.|\n)*ST-100(.|\n)*Inventurdifferenzen(.|\n)*ST-100", sHTML)
        ' The margins of form 3 (1 cm each) in the one style attribute of the page cell.
        Assert.Matches("<TD style='height:\*;[^']*padding-left:1cm;padding-right:1cm;padding-top:1cm;padding-bottom:0'[^>]*>", sHTML)
    End Sub

    ''' <summary>Both print pages take the report parameters as XML, past the request validation of the program.</summary>
    <Fact>
    Public Sub PrintPagesTakeDlgParamsXml()
        mMakeCustomReports()
        ' URL-encoded so the query string carries the XML, angle brackets included, back after
        ' decoding.
        Dim sQuery As String = "&DlgParams=" & System.Web.HttpUtility.UrlEncode(msInventoryParams)
        Dim colPages As New List(Of String)
        ' Both pages are driven through IHttpHandler.ProcessRequest, as ASP.NET calls them.
        For Each oPage As System.Web.IHttpHandler In New System.Web.IHttpHandler() {New dorrador.Web.PrintPage, New dorrador.Web.ReportPrintChoicePage}
            Dim oWriter As New IO.StringWriter
            ' One query carries both ID and ReportID, so the same context fits either page.
            Dim oContext As System.Web.HttpContext = LoginPageTests.goNewContext("print.aspx", "Type=Report&ID=9401&ReportID=9401" & sQuery, StockReportTests.goLoggedInSession(), oWriter)
            ' ValidateInput turns on ASP.NET request validation, which throws when a value
            ' containing markup is read through the request collections. Each page must still get
            ' DlgParams and print the selection.
            oContext.Request.ValidateInput()
            oPage.ProcessRequest(oContext)
            Assert.Contains("Inventory: 9001; ShowBalanceSystem: ja", oWriter.ToString())
        Next
    End Sub

    <Fact>
    Public Sub ReportPrintChoiceTellsOfAMissingReport()
        ' No report 987654 exists, so the page must render its error element instead.
        Dim sHTML As String = dorrador.Web.ReportPrintChoicePage.gsRender(moCore.oClientInfo, New NameValueCollection From {{"ReportID", "987654"}})
        Assert.Contains("id=""error""", sHTML)
    End Sub
    ''' <summary>Custom report 9501 on user data view 9501 (customer number, name and city of the customers).</summary>
    <Fact>
    Public Sub PrintPageRendersDataViewReport()
        ' The view lists customer 9001 and its address from the reminder data.
        mMakeReminder()
        mExec("DELETE FROM tdUserDataViews WHERE UserDataViewID=9501")
        mExec("DELETE FROM tdUserDataViewFields WHERE UserDataViewID=9501")
        mExec("DELETE FROM tdCustomReports WHERE ReportID=9501")
        mExec("INSERT INTO tdUserDataViews (UserDataViewID, DataViewName, UserDataViewDesc, Owner) VALUES (9501, 'Customers', 'Kundenliste', 'ADMIN')")
        ' FieldIndex sets the column order (number, name, city), the order the regex below
        ' expects.
        mExec("INSERT INTO tdUserDataViewFields (UserDataViewID, FieldName, FieldIndex) VALUES (9501, 'Customers.CustomerNumber', 1)")
        mExec("INSERT INTO tdUserDataViewFields (UserDataViewID, FieldName, FieldIndex) VALUES (9501, 'CustomerAddresses.Name1', 2)")
        mExec("INSERT INTO tdUserDataViewFields (UserDataViewID, FieldName, FieldIndex) VALUES (9501, 'CustomerAddresses.City', 3)")
        ' DataSourceType 2 makes the report read user data view 9501 instead of a reporting page.
        mExec("INSERT INTO tdCustomReports (ReportID, ReportDesc, DataSourceType, UserDataViewID, FormID, CreateMenu) VALUES (9501, 'Kundenliste', 2, 9501, 3, 0)")
        Dim sHTML As String = dorrador.Web.PrintPage.gsRender(moCore.oClientInfo, New NameValueCollection From {{"Type", "Report"}, {"ID", "9501"}})
        Assert.Matches("K-9001(.|\n)*Muster AG(.|\n)*Zürich", sHTML)
    End Sub

    ''' <summary>A cell shown only on the last record leaves the cells after it their data.</summary>
    <Fact>
    Public Sub LastRecordCellKeepsTheRestOfTheRow()
        ' Calls the data-view test as setup, which also rebuilds report 9501.
        PrintPageRendersDataViewReport()
        ' A copy of form 3 is edited, so the stock form stays as it is.
        Dim lFormID As Integer = dorrador.FrontendApp.Print.ToolFunctions.gnCopyForm(moCore.oClientInfo, "3", "Bericht Ende", True)
        ' Finds the copy's member of type 99 through its settings row.
        Dim lBodyID As Integer = CInt(DataParams.gvntGetParamValue(moCore.oClientInfo, "SELECT s.MemberID FROM tdPrintFormsSettings s INNER JOIN tdPrintFormMembers m ON m.MemberID=s.MemberID WHERE s.FormID=@p0 AND m.MemberTypeID=99", 0, 0, lFormID))
        ' Cell 1 of row 2 gets the text ENDE and GroupTypeToShow:2. ColWidth and RowHeight keep
        ' the cell laid out.
        mExec("UPDATE tdPrintFormsMemberContent SET ActionText='ENDE', Params='ColWidth:16;RowHeight:0.5;GroupTypeToShow:2;' WHERE MemberID=@p0 AND Row=2 AND Col=1", lBodyID)
        Dim sHTML As String = dorrador.Web.PrintPage.gsRender(moCore.oClientInfo, New NameValueCollection From {{"Type", "Report"}, {"ID", "9501"}, {"FormID", CStr(lFormID)}})
        ' ENDE's cell must be followed directly by a cell with text, so the data after it still
        ' prints.
        Assert.Matches("ENDE</TD><TD[^>]*>[^<]+</TD>", sHTML)
    End Sub

    ''' <summary>A report longer than a page breaks into pages, each with the table header of the body section.</summary>
    <Fact>
    Public Sub LongReportRepeatsTheTableHeaderOnEveryPage()
        PrintPageRendersDataViewReport()
        mExec("DELETE FROM tdCustomers WHERE CustomerID BETWEEN 9901 AND 9912")
        ' Twelve more customers on the same address give 13 rows, enough to run past the short
        ' page set below.
        For lCustomer As Integer = 9901 To 9912
            mExec("INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID) VALUES (@p0, @p1, 9001)", lCustomer, "K-" & lCustomer)
        Next
        Dim lFormID As Integer = dorrador.FrontendApp.Print.ToolFunctions.gnCopyForm(moCore.oClientInfo, "3", "Bericht klein", True)
        ' This PageSize makes the copy's page too short for all 13 rows.
        mExec("UPDATE tdPrintForms SET PageSize='0;21;7' WHERE FormID=@p0", lFormID)
        Dim lBodyID As Integer = CInt(DataParams.gvntGetParamValue(moCore.oClientInfo, "SELECT s.MemberID FROM tdPrintFormsSettings s INNER JOIN tdPrintFormMembers m ON m.MemberID=s.MemberID WHERE s.FormID=@p0 AND m.MemberTypeID=99", 0, 0, lFormID))
        ' KOPFZEILE marks cell 1 of row 1, the table header, so counting it counts the pages that
        ' have the header.
        mExec("UPDATE tdPrintFormsMemberContent SET ActionText='KOPFZEILE' WHERE MemberID=@p0 AND Row=1 AND Col=1", lBodyID)
        Dim sHTML As String = dorrador.Web.PrintPage.gsRender(moCore.oClientInfo, New NameValueCollection From {{"Type", "Report"}, {"ID", "9501"}, {"FormID", CStr(lFormID)}})
        Dim lHeaders As Integer = Text.RegularExpressions.Regex.Matches(sHTML, "KOPFZEILE").Count
        ' More than two header rows means at least three pages.
        Assert.True(lHeaders > 2, "header rows: " & lHeaders)
        ' The page total equals the header count, so each page got exactly one header.
        Assert.Contains("Seite 2 von " & lHeaders, sHTML)
        ' A form without Params takes the default ones, automatic page breaks included.
        mExec("UPDATE tdPrintForms SET Params='' WHERE FormID=@p0", lFormID)
        Assert.Contains("Seite 2 von", dorrador.Web.PrintPage.gsRender(moCore.oClientInfo, New NameValueCollection From {{"Type", "Report"}, {"ID", "9501"}, {"FormID", CStr(lFormID)}}))
        ' The form taken from the report (no FormID given) shows its first page only, as its display says.
        mExec("UPDATE tdPrintForms SET PageDisplayParams='1' WHERE FormID=@p0", lFormID)
        ' The report now names the copy, and no FormID is passed below, so the form comes from the
        ' report.
        mExec("UPDATE tdCustomReports SET FormID=@p0 WHERE ReportID=9501", lFormID)
        Assert.DoesNotContain("Seite 2 von", dorrador.Web.PrintPage.gsRender(moCore.oClientInfo, New NameValueCollection From {{"Type", "Report"}, {"ID", "9501"}}))
    End Sub
    ''' <summary>A print batch with the sales order 9201 (batch type 2) goes to files for the print service.</summary>
    <Fact>
    Public Sub BatchIsConvertedToServerPrintFiles()
        Dim sFolder As String = msMakeServerPrintBatch(9601, 2, "batchprint")
        Try
            ' The number of jobs converted is returned. ServerPrintPath is removed in Finally so
            ' later tests don't write into this folder.
            Assert.Equal(1, dorrador.FrontendApp.Print.ToolFunctions.glConvertBatchToServerprint(moCore.oClientInfo, 9601))
        Finally
            mExec("DELETE FROM tdGeneralProperties WHERE PropertyName='ServerPrintPath'")
        End Try
        ' Output files are named ServerPrint*.htm. The info file shares the base name with the
        ' .xml extension.
        Dim asFiles As String() = IO.Directory.GetFiles(sFolder, "ServerPrint*.htm")
        Assert.Single(asFiles)
        Assert.Contains("Schraube M8", IO.File.ReadAllText(asFiles(0)))
        Assert.Contains("<PrinterPath>PRN-RECHNUNG</PrinterPath>", IO.File.ReadAllText(IO.Path.ChangeExtension(asFiles(0), ".xml")))
        ' Printing moves sales order 9201 from state 1 to state 3.
        Assert.Equal(3, CInt(DataParams.gvntGetParamValue(moCore.oClientInfo, "SELECT OrderState FROM tdSalesOrders WHERE OrderID=9201", 0, 0)))
        ' A printed job is not converted again.
        Assert.Equal(0, dorrador.FrontendApp.Print.ToolFunctions.glConvertBatchToServerprint(moCore.oClientInfo, 9601))
    End Sub

    ''' <summary>A job whose Parameter is no well-formed XML is skipped; the batch's other job is still converted and counted.</summary>
    <Fact>
    Public Sub BatchSkipsAJobWithMalformedParameter()
        msMakeServerPrintBatch(9621, 2, "batchmalformed")
        ' The second job's Parameter leaves its tags unclosed.
        mExec("INSERT INTO tsPrintBatch (BatchDataID, BatchID, BatchTypeID, Parameter, PrinterPath) VALUES (9622, 9621, 2, @p0, 'PRN-RECHNUNG')", "<Call><Params><OrderType>Sales</OrderType>")
        Try
            ' Only the well-formed job is counted.
            Assert.Equal(1, dorrador.FrontendApp.Print.ToolFunctions.glConvertBatchToServerprint(moCore.oClientInfo, 9621))
        Finally
            mExec("DELETE FROM tdGeneralProperties WHERE PropertyName='ServerPrintPath'")
        End Try
        ' The skipped job gets no DatePrinted, so it stays unprinted.
        Assert.Equal(0, CInt(DataParams.gvntGetParamValue(moCore.oClientInfo, "SELECT COUNT(*) FROM tsPrintBatch WHERE BatchDataID=9622 AND DatePrinted IS NOT NULL", 0, 0)))
    End Sub

    ''' <summary>Batch lBatchID of type lBatchTypeID with one job printing sales order 9201; ServerPrintPath is the data folder's sFolder.</summary>
    Private Function msMakeServerPrintBatch(ByVal lBatchID As Integer, ByVal lBatchTypeID As Integer, ByVal sFolder As String) As String
        mMakeOrders()
        ' sFolder arrives as a bare name and becomes a path under the data folder, created if
        ' missing.
        sFolder = IO.Path.Combine(moCore.sDataFolder, sFolder)
        IO.Directory.CreateDirectory(sFolder)
        mExec("DELETE FROM tdGeneralProperties WHERE PropertyName='ServerPrintPath'")
        ' ServerPrintPath for division 0 and fiscal year 0 tells the conversion where to write its
        ' files.
        mExec("INSERT INTO tdGeneralProperties (PropertyName, PropertyValue, DivisionNr, FiscalYear) VALUES ('ServerPrintPath', @p0, 0, 0)", sFolder)
        mExec("DELETE FROM tsPrintBatch WHERE BatchID=@p0", lBatchID)
        mExec("DELETE FROM tsPrintBatches WHERE BatchID=@p0", lBatchID)
        mExec("INSERT INTO tsPrintBatches (BatchID, BatchDesc, BatchTypeID) VALUES (@p0, 'Rechnungen', @p1)", lBatchID, lBatchTypeID)
        ' The single job has BatchDataID equal to lBatchID and prints sales order 9201 with form 1
        ' to printer PRN-RECHNUNG.
        mExec("INSERT INTO tsPrintBatch (BatchDataID, BatchID, BatchTypeID, Parameter, PrinterPath) VALUES (@p0, @p0, @p1, @p2, 'PRN-RECHNUNG')", lBatchID, lBatchTypeID,
              "<Call><Params><OrderType>Sales</OrderType><RecordID>9201</RecordID><BatchID>" & lBatchID & "</BatchID><FormID>1</FormID></Params></Call>")
        Return sFolder
    End Function

    ''' <summary>A printed job goes to the commit task its batch type names (BatchCommitPage not an .aspx page):
    ''' the handlers registered for that task's BatchDataPrinted event get the job; no task, no call.</summary>
    <Theory>
    <InlineData("PrintCommit", "PrintCommit|BatchDataPrinted|9611|9611")>
    <InlineData("", "")>
    <InlineData("commit.aspx", "")>
    Public Sub PrintedBatchJobReachesTheCommitTask(ByVal sCommitTask As String, ByVal sExpected As String)
        ' Batch and type are both 9611, so the params and BatchTypeID of the expected call both
        ' read 9611.
        msMakeServerPrintBatch(9611, 9611, "batchcommit")
        mExec("DELETE FROM tsPrintBatchTypes WHERE BatchTypeID=9611")
        mExec("INSERT INTO tsPrintBatchTypes (BatchTypeID, BatchTypeDesc, BatchCommitPage) VALUES (9611, 'Commit', @p0)", sCommitTask)
        ' Registered in the system data source as handler of PrintCommit/BatchDataPrinted,
        ' pointing at BatchCommitHandler in this assembly. Active -1 switches it on.
        DataParams.glParamExecute(moCore.oClientInfo, "INSERT INTO tsSysEvents (EventID, Publisher, EventName, AssemblyName, ClassName, SortOrder, Active) VALUES (90111, 'PrintCommit', 'BatchDataPrinted', 'dorrador.Tests', 'dorrador.Tests.BatchCommitHandler', 1, -1)", PublicEnums.glDataSourceSystem)
        ' mcolCalls is shared, so it is emptied before the run.
        BatchCommitHandler.mcolCalls.Clear()
        Try
            Assert.Equal(1, dorrador.FrontendApp.Print.ToolFunctions.glConvertBatchToServerprint(moCore.oClientInfo, 9611))
        Finally
            mExec("DELETE FROM tdGeneralProperties WHERE PropertyName='ServerPrintPath'")
            ' The event row is removed even on failure, so other batch tests never reach the
            ' handler.
            DataParams.glParamExecute(moCore.oClientInfo, "DELETE FROM tsSysEvents WHERE EventID=90111", PublicEnums.glDataSourceSystem)
        End Try
        ' Calls are joined by ";". PrintCommit gives one entry, while an empty task or commit.aspx
        ' gives none.
        Assert.Equal(sExpected, String.Join(";", BatchCommitHandler.mcolCalls))
    End Sub

    <Fact>
    Public Sub InsertScriptAndFileAreMadeFromData()
        mMakeReminder()
        ' The where clause picks the RE-1002 row. Both False flags are passed as given.
        Dim sScript As String = dorrador.FrontendApp.Print.DataFunctions.gsCreateInsertFromDB(moCore.oClientInfo, "tdReminderResultsPos", "ReminderID=9001 AND DocumentNr='RE-1002'", False, False)
        ' Columns follow the table's order, and after "VALUES (" comes a space before the first
        ' value. The date value is quoted.
        Assert.StartsWith("INSERT tdReminderResultsPos (ReminderID,ReminderLevel,DueDate,InterestDays,Invoiced,Payed,OpenItemNr,DocumentDate,Interest,DocumentNr) VALUES ( 9001,9001,'", sScript)
        ' Numbers may carry trailing zero decimals, hence (\.0+)?. The script ends with " )" and
        ' CRLF.
        Assert.Matches(",300(\.0+)?,0(\.0+)?,'OP-2','[^']+',4(\.0+)?,'RE-1002' \)\r\n$", sScript)
        Dim oContent As New dorrador.Sys.Tools.FastString
        oContent.bAppend(sScript)
        ' The file is written to the data folder and its full path is returned.
        Dim sFile As String = dorrador.FrontendApp.Print.ToolFunctions.gsCreateFile(moCore.oClientInfo, oContent, "Export.sql", moCore.sDataFolder, False)
        Assert.Equal(sScript, IO.File.ReadAllText(sFile))
    End Sub
    Private Function msRows(ByVal rs As Recordset, ByVal ParamArray asFields() As String) As String
        Dim colRows As New List(Of String)
        ' A missing recordset yields the text (Nothing), so an assert reports it instead of
        ' throwing.
        If rs Is Nothing Then Return "(Nothing)"
        ' Rewinds only when there are records. An empty recordset gives "".
        If rs.RecordCount > 0 Then rs.MoveFirst()
        Do While Not rs.EOF
            ' Field values are joined by | and rows by ;, for example "0|Alle;1|Customers".
            colRows.Add(String.Join("|", asFields.Select(Function(sField) rs(sField).sValue)))
            rs.MoveNext()
        Loop
        Return String.Join(";", colRows)
    End Function

    ''' <summary>What the print designer offers for the custom reports: data codes, field groups and insertable fields.</summary>
    <Fact>
    Public Sub DesignerListsDataCodesGroupsAndFields()
        mMakeCustomReports()
        ' Adds user data view 9501 and report 9501 next to report 9401.
        PrintPageRendersDataViewReport()
        Dim ci As ClientInfo = moCore.oClientInfo
        ' Member 202's data codes, joined by ";".
        Assert.Equal("DocumentNr;DocumentDate;DueDate;Invoiced;Balance", dorrador.FrontendApp.Print.ToolFunctions.gsGetMemberDataCodes(ci, 202))
        ' Group 0, Alle, comes first, then one group per table of data view 9501.
        Assert.Equal("0|Alle;1|Customers;2|CustomerAddresses", msRows(dorrador.FrontendApp.Print.ToolFunctions.grsGetDataSourceGroupNames(ci, "9501"), "GroupID", "GroupDesc"))
        ' With 1 as the third argument, group 1 moves to the front.
        Assert.Equal("1|Customers;0|Alle;2|CustomerAddresses", msRows(dorrador.FrontendApp.Print.ToolFunctions.grsGetDataSourceGroupNames(ci, "9501", 1), "GroupID", "GroupDesc"))
        ' ActionIDs count up from 151 in FieldIndex order. ActionText wraps the field name, with
        ' its dot turned into _, as $...,0$.
        Dim sDataViewFields As String = "151|Kundennummer|$Customers_CustomerNumber,0$;152|Name|$CustomerAddresses_Name1,0$;153|Ort|$CustomerAddresses_City,0$"
        Assert.Equal(sDataViewFields, msRows(dorrador.FrontendApp.Print.ToolFunctions.grsGetDataSourceFieldNames(ci, "9501"), "ActionID", "ActionDesc", "ActionText"))
        ' The CustomReporting function must give the same list for a data view.
        Assert.Equal(sDataViewFields, msRows(dorrador.FrontendApp.Print.CustomReporting.grsGetDataSourceFieldNames(ci, "9501"), "ActionID", "ActionDesc", "ActionText"))
        ' With 1, only the fields of group 1, Customers, remain.
        Assert.Equal("151|Kundennummer|$Customers_CustomerNumber,0$", msRows(dorrador.FrontendApp.Print.ToolFunctions.grsGetDataSourceFieldNames(ci, "9501", 1), "ActionID", "ActionDesc", "ActionText"))
        Assert.Equal("151|Kundennummer|$Customers_CustomerNumber,0$", msRows(dorrador.FrontendApp.Print.CustomReporting.grsGetDataSourceFieldNames(ci, "9501", 1), "ActionID", "ActionDesc", "ActionText"))
        ' For a report drawn from a reporting page, the fields depend on the dialog parameters, so
        ' msInventoryParams is passed.
        Dim sReportFields As String = msRows(dorrador.FrontendApp.Print.ToolFunctions.grsGetDataSourceFieldNames(ci, "9401", 0, msInventoryParams), "ActionID", "ActionDesc", "ActionText")
        Assert.Contains("153|Artikel|$ProductNumber,0$;154|Kurzbezeichnung|$Matchcode,0$", sReportFields)
        ' The report caption (997) and selection (998) entries are offered as fields too.
        Assert.Contains("997|Berichtskopf|$REPORTCAPTION,0$;998|Auswahl|$REPORTSELECTION,0$", sReportFields)
        ' CustomReporting's list puts a group title entry, 151, right before Artikel.
        Assert.Contains("151|Gruppentitel-Value|$RptGroupValue,0$;153|Artikel|$ProductNumber,0$", msRows(dorrador.FrontendApp.Print.CustomReporting.grsGetDataSourceFieldNames(ci, "9401", 0, msInventoryParams), "ActionID", "ActionDesc", "ActionText"))
        ' Data view columns are named Table_Field.
        Assert.Contains("K-9001|Zürich", msRows(dorrador.FrontendApp.Print.ToolFunctions.grsGetDataViewData(ci, 9501), "Customers_CustomerNumber", "CustomerAddresses_City"))
        ' The description names the data code DocumentNr, the first of member 202's codes.
        Assert.Equal("benutzerdef. DataCode(DocumentNr)", dorrador.FrontendApp.Print.ToolFunctions.gsGetContentDesc(ci, 202, 2, 1))
    End Sub
    ''' <summary>A sales order filed as a PDF document and mailed as text with the order attached as a file.</summary>
    <Fact>
    Public Sub SalesOrderIsFiledAsPdfAndMailedWithAttachment()
        mMakeOrders()
        mExec("UPDATE tdAddresses SET Email='einkauf@muster.example' WHERE AddressID=9001")
        ' A client of its own: the PDF mode stays in the client's session cache.
        Dim oPdfClient As ClientInfo = moCore.goNewClientInfo()
        ' The trailing True is the PDF switch, as in the reminder PDF test.
        Dim lDocID As Integer = dorrador.FrontendApp.Print.ToolFunctions.glCreateOrderDocument(oPdfClient, 9201, 1, dorrador.FrontendApp.Print.ToolFunctions.wfEnumOrderType.Sales, True, "", "", "", True)
        Assert.Equal("application/pdf", DataParams.gvntGetParamValue(moCore.oClientInfo, "SELECT DocumentTypeDesc FROM tdDocuments WHERE DocumentID=@p0", 0, "", lDocID))
        ' The stored bytes start with %PDF.
        Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(dorrador.Sys.Document.DocStorage.galGetBinaryData(moCore.oClientInfo, lDocID), 0, 4))

        Dim oClient As ClientInfo = moCore.goNewClientInfo()
        oClient.sDocPath = IO.Path.Combine(moCore.sDataFolder, "maildocs")
        ' Called with the client's sDocPath before mailing, where the attachment file is read back
        ' below.
        DatabaseSetup.gbEnsureDatabases("", oClient.sDocPath)
        ' ofrmSalesOrders4 and False are passed as given, with the subject Ihre Rechnung.
        Dim lMailID As Integer = dorrador.FrontendApp.Print.ToolFunctions.glSendOrderMail(oClient, 9201, 1, dorrador.FrontendApp.Print.ToolFunctions.wfEnumOrderType.ofrmSalesOrders4, False, "Ihre Rechnung")
        Dim rs As Recordset = DataParams.grsGetParamRecordset(moCore.oClientInfo, "SELECT MailTo, Body, DocumentIDs FROM tdMails WHERE MailID=@p0", 0, lMailID)
        Assert.Equal("einkauf@muster.example", rs("MailTo").sValue)
        Assert.StartsWith("Sehr geehrter Kunde", rs("Body").sValue)
        ' DocumentIDs holds a single ID here, read with CInt. Its document path is the file
        ' R-9201.htm.
        Assert.Equal("R-9201.htm", DataParams.gvntGetParamValue(moCore.oClientInfo, "SELECT DocumentPath FROM tdDocuments WHERE DocumentID=@p0", 0, "", CInt(rs("DocumentIDs").sValue)))
        ' The attachment lies under sDocPath in the current database's folder.
        Assert.Contains("Schraube M8", IO.File.ReadAllText(IO.Path.Combine(oClient.sDocPath, oClient.oClientProperties.sCurrentDatabase, "R-9201.htm")))
    End Sub

    ''' <summary>A new data view report saved before a data view is chosen is stored with data view 0.</summary>
    <Fact>
    Public Sub NewDataViewReportIsSavedWithoutDataView()
        Dim oXml As New dorrador.Sys.Xml.XmlDocument
        ' An empty txtCurrReportID makes this a new report. The empty cboDataView is the data view
        ' not yet chosen.
        oXml.loadXML("<DlgParams><txtCurrReportID></txtCurrReportID><txtReportDesc>Kunden neu</txtReportDesc><txtDataSourceType>2</txtDataSourceType><cboBusinessData></cboBusinessData><cboDataView></cboDataView><cboForm>3</cboForm></DlgParams>")
        ' Returns the new ReportID, which is deleted again in Finally.
        Dim lReportID As Integer = dorrador.FrontendApp.Print.CustomReporting.glReportSave(moCore.oClientInfo, oXml)
        Try
            Assert.Equal(0, CInt(DataParams.gvntGetParamValue(moCore.oClientInfo, "SELECT UserDataViewID FROM tdCustomReports WHERE ReportID=@p0", 0, -1, lReportID)))
        Finally
            mExec("DELETE FROM tdCustomReports WHERE ReportID=@p0", lReportID)
        End Try
    End Sub

    ''' <summary>A 16-digit reference without a format of its own is made of the customer and order digits.</summary>
    <Fact>
    Public Sub ReferenceNumberWithoutFormatTakesCustomerAndOrderDigits()
        mMakeOrders()
        ' A copy of form 1 is edited, so the stock form stays as it is.
        Dim lFormID As Integer = dorrador.FrontendApp.Print.ToolFunctions.gnCopyForm(moCore.oClientInfo, "1", "Auftrag Referenz", True)
        ' Finds the copy's member of type 4 through its settings row.
        Dim lHeadID As Integer = CInt(DataParams.gvntGetParamValue(moCore.oClientInfo, "SELECT s.MemberID FROM tdPrintFormsSettings s INNER JOIN tdPrintFormMembers m ON m.MemberID=s.MemberID WHERE s.FormID=@p0 AND m.MemberTypeID=4", 0, 0, lFormID))
        ' Cell 1 of row 2 of that member prints "Ref: " followed by the code.
        mExec("UPDATE tdPrintFormsMemberContent SET ActionText='Ref: $CUSTOMREFERENCENUMBERNOTRIM$' WHERE MemberID=@p0 AND Row=2 AND Col=1", lHeadID)
        ' Both properties are removed in Finally, so later prints see neither setting.
        mExec("INSERT INTO tdGeneralProperties (PropertyName, PropertyValue, DivisionNr, FiscalYear) VALUES ('RefNumberSize', '16', 0, 0)")
        mExec("INSERT INTO tdGeneralProperties (PropertyName, PropertyValue, DivisionNr, FiscalYear) VALUES ('RefNrFormat', '', 0, 0)")
        Try
            Dim sHTML As String = dorrador.Web.PrintPage.gsRender(moCore.oClientInfo, New NameValueCollection From {{"Type", "Sales"}, {"ID", "9201"}, {"FormID", CStr(lFormID)}})
            ' The expected value holds the digits of customer 9001 and order 9201, zero-padded and
            ' grouped by spaces.
            Assert.Contains("Ref: 0 00000 09001 9201", sHTML)
        Finally
            mExec("DELETE FROM tdGeneralProperties WHERE PropertyName IN ('RefNumberSize', 'RefNrFormat')")
        End Try
    End Sub
End Class

''' <summary>A batch commit task's handler: notes publisher, event, params and the job's BatchTypeID of each call.</summary>
Public Class BatchCommitHandler
    Implements Sys.Main.ISysEvents2
    ''' <summary>
    ''' Shared, because the handler is named to the event system only by assembly and class name and
    ''' the test holds no instance of it. PrintedBatchJobReachesTheCommitTask clears the list before
    ''' each run.
    ''' </summary>
    Public Shared mcolCalls As New List(Of String)

    ''' <summary>
    ''' Nothing is recorded here. Only OnAfter notes calls.
    ''' </summary>
    Public Sub OnBefore(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bCancel As Boolean, ByRef sMsg As String) Implements Sys.Main.ISysEvents2.OnBefore
    End Sub

    Public Sub OnAfter(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bError As Boolean, ByRef sMsg As String) Implements Sys.Main.ISysEvents2.OnAfter
        ' oParam must be a DynamicObject carrying BatchTypeID. One entry reads like
        ' "PrintCommit|BatchDataPrinted|9611|9611".
        mcolCalls.Add(sPublisher & "|" & sEventName & "|" & sParams & "|" & CType(oParam, Sys.Tools.DynamicObject).lProp("BatchTypeID"))
    End Sub

    ''' <summary>
    ''' Info events are ignored.
    ''' </summary>
    Public Sub OnInfo(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef sMsg As String) Implements Sys.Main.ISysEvents2.OnInfo
    End Sub
End Class
