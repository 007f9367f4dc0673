Imports System.Collections.Specialized
Imports System.Drawing
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.Print
Imports dorrador.BusinessTasks.Purchase.Orders
Imports Xunit

''' <summary>Part 001: order sums, forms without FormID, form export, filed documents and images.</summary>
<Collection("Core")>
Public Class PrintFormAndDocumentTests
    ''' <summary>
    ''' Shared test fixture. Every render, query and data call in this class runs under its
    ''' oClientInfo, and its data folder holds the files these tests write.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture
    ''' <summary>
    ''' A PrintTests instance on the same fixture, used only for its data builders (mMakeOrders,
    ''' mMakeReminder, mMakeCustomReports). The orders, reminder and reports these tests print are
    ''' therefore the same rows PrintTests checks.
    ''' </summary>
    Private ReadOnly moData As PrintTests

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
        moData = New PrintTests(oCore)
    End Sub

    Private Sub mExec(ByVal sSQL As String, ByVal ParamArray avValues() As Object)
        DataParams.glParamExecute(moCore.oClientInfo, sSQL, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDefault, avValues)
    End Sub

    ''' <summary>
    ''' Renders print.aspx in memory from a query built here. FormID and Preview default to empty
    ''' strings, so a call without sFormID leaves the choice of form to the page.
    ''' </summary>
    Private Function msPrint(ByVal sType As String, ByVal lID As Integer, Optional ByVal sFormID As String = "", Optional ByVal sPreview As String = "") As String
        Return dorrador.Web.PrintPage.gsRender(moCore.oClientInfo, New NameValueCollection From {{"Type", sType}, {"ID", CStr(lID)}, {"FormID", sFormID}, {"Preview", sPreview}})
    End Function

    ''' <summary>A purchase order saved by the purchase module prints its sum, also when none was stored.</summary>
    <Fact>
    Public Sub SavedPurchaseOrderPrintsItsSum()
        ' Recreates supplier 9301, the CHF currency with its sign Fr., and the other order data,
        ' so the total below prints in francs.
        moData.mMakeOrders()
        Dim oOrder As PurchaseOrder = PurchaseOrderMethods2.goCreatePurchaseOrder(moCore.oClientInfo, 2, "", 9301, False)
        oOrder.oMember.Prop("CurrUnit") = "CHF"
        Dim oPos As New PurchaseOrderPos
        oPos.oMember.Prop("Quantity") = 20
        oPos.oMember.Prop("Price") = 4.5D
        oPos.oMember.Prop("PosText") = "Blech 3mm"
        ' One position, 20 × 4.5 = 90, is the whole order sum expected below.
        oOrder.Positions.bAdd(oPos)
        ' Saving through the purchase module is what fills OrderSum in tdPurchaseOrders, so the
        ' first assert reads 90 there.
        Dim lOrderID As Integer = PurchaseOrderMethodsT.glSavePurchaseOrder(moCore.oClientInfo, oOrder, False)
        Try
            Assert.Equal(90D, CDec(DataParams.gvntGetParamValue(moCore.oClientInfo, "SELECT OrderSum FROM tdPurchaseOrders WHERE OrderID=@p0", 0, 0, lOrderID)))
            Assert.Contains("Total Fr. 90.00", msPrint("Purchase", lOrderID, "1"))
            ' With OrderSum cleared, the printed total can't come from the stored sum. The same
            ' 90.00 must still appear, so the print derives it from the positions.
            mExec("UPDATE tdPurchaseOrders SET OrderSum=NULL WHERE OrderID=@p0", lOrderID)
            Assert.Contains("Total Fr. 90.00", msPrint("Purchase", lOrderID, "1"))
        Finally
            ' Positions go first, then the order. Both deletes run even when an assert fails, so
            ' the new order doesn't stay behind for later tests.
            mExec("DELETE FROM tdPurchaseOrderPos WHERE OrderID=@p0", lOrderID)
            mExec("DELETE FROM tdPurchaseOrders WHERE OrderID=@p0", lOrderID)
        End Try
    End Sub

    ''' <summary>Without FormID the order type (purchase) or the reminder level names the form.</summary>
    <Theory>
    <InlineData("Purchase", 9301, "Bestellung B-9301")>
    <InlineData("Reminder", 9001, "RE-1002")>
    Public Sub PrintWithoutFormTakesTheFormOfTheType(ByVal sType As String, ByVal lID As Integer, ByVal sExpected As String)
        moData.mMakeOrders()
        ' A reminder copies form 2 and anything else copies form 1, under the name Schmal. The
        ' copy's new FormID is returned.
        Dim lFormID As Integer = ToolFunctions.gnCopyForm(moCore.oClientInfo, If(sType = "Reminder", "2", "1"), "Schmal")
        ' The second PageSize value, 15, is what shows up below as width:15cm. Seeing it proves
        ' the copy was used and not the stock form.
        mExec("UPDATE tdPrintForms SET PageSize='0;15;20' WHERE FormID=@p0", lFormID)
        mExec("UPDATE tdPurchaseOrderTypes SET PrintForms=@p0 WHERE OrderType=2", CStr(lFormID))
        ' The level's PrintForms list starts with the copy, followed by form 1.
        mExec("UPDATE tdReminderLevels SET PrintForms=@p0 WHERE LevelID=9001", lFormID & ";1")
        Try
            ' Both an empty FormID and "0" must count as no form given, so the type or level picks
            ' the form.
            For Each sFormID As String In {"", "0"}
                Dim sHTML As String = msPrint(sType, lID, sFormID)
                Assert.Contains(sExpected, sHTML)
                Assert.Contains("width:15cm", sHTML)
            Next
        Finally
            ' Level 9001 needs no reset here, because mMakeReminder deletes and recreates it on
            ' every call.
            mExec("UPDATE tdPurchaseOrderTypes SET PrintForms=NULL WHERE OrderType=2")
        End Try
    End Sub

    ''' <summary>A reminder filed as a file with form 0: the level's form, the file Order.htm, recorded so.</summary>
    <Fact>
    Public Sub ReminderIsFiledAsFileOrderHtm()
        moData.mMakeReminder()
        ' The form 0 passed below defers to this level setting, which names form 2.
        mExec("UPDATE tdReminderLevels SET PrintForms='2' WHERE LevelID=9001")
        Dim oClient As ClientInfo = moCore.goNewClientInfo()
        oClient.sDocPath = IO.Path.Combine(moCore.sDataFolder, "reminderdocs")
        ' The filed file is expected in a folder named after the current database under sDocPath,
        ' so that folder is created first.
        IO.Directory.CreateDirectory(IO.Path.Combine(oClient.sDocPath, oClient.oClientProperties.sCurrentDatabase(True)))
        Dim lDocID As Integer = ToolFunctions.glCreateOrderDocument(oClient, 9001, 0, ToolFunctions.wfEnumOrderType.Reminder, False)
        ' DocumentPath holds only the file name, relative to that folder.
        Assert.Equal("Order.htm", DataParams.gvntGetParamValue(moCore.oClientInfo, "SELECT DocumentPath FROM tdDocuments WHERE DocumentID=@p0", 0, "", lDocID))
        Assert.Contains("RE-1002", IO.File.ReadAllText(IO.Path.Combine(oClient.sDocPath, oClient.oClientProperties.sCurrentDatabase(True), "Order.htm")))
    End Sub

    ''' <summary>A reminder filed as a PDF file: the file Order.pdf, recorded so.</summary>
    <Fact>
    Public Sub ReminderIsFiledAsPdfFileOrderPdf()
        moData.mMakeReminder()
        Dim oClient As ClientInfo = moCore.goNewClientInfo()
        oClient.sDocPath = IO.Path.Combine(moCore.sDataFolder, "reminderdocs")
        IO.Directory.CreateDirectory(IO.Path.Combine(oClient.sDocPath, oClient.oClientProperties.sCurrentDatabase(True)))
        ' Form 2 is given directly. The trailing True is the PDF switch, as the Order.pdf name and
        ' header checked below show.
        Dim lDocID As Integer = ToolFunctions.glCreateOrderDocument(oClient, 9001, 2, ToolFunctions.wfEnumOrderType.Reminder, False, "", "", "", True)
        Assert.Equal("Order.pdf", DataParams.gvntGetParamValue(moCore.oClientInfo, "SELECT DocumentPath FROM tdDocuments WHERE DocumentID=@p0", 0, "", lDocID))
        Dim abyData As Byte() = IO.File.ReadAllBytes(IO.Path.Combine(oClient.sDocPath, oClient.oClientProperties.sCurrentDatabase(True), "Order.pdf"))
        ' A PDF file starts with the four ASCII bytes %PDF.
        Assert.Equal("%PDF", Global.System.Text.Encoding.ASCII.GetString(abyData, 0, 4))
    End Sub

    ''' <summary>A filed document as the background of a form links to its file.</summary>
    <Fact>
    Public Sub FiledDocumentIsLinkedAsFormBackground()
        moData.mMakeOrders()
        Dim lDocID As Integer = ToolFunctions.glCreateOrderDocument(moCore.oClientInfo, 9201, 1, ToolFunctions.wfEnumOrderType.Sales)
        Dim lFormID As Integer = ToolFunctions.gnCopyForm(moCore.oClientInfo, "1", "Rechnung Briefpapier")
        ' Params is a run of Key:Value pairs, each ending in ";". DocID points the form background
        ' at the document just filed, and -1 is VB's True.
        mExec("UPDATE tdPrintForms SET Params=@p1 WHERE FormID=@p0", lFormID, "AutoPB:-1;DocID:" & lDocID & ";DocPrint:-1;")
        ' The closing quote pins the end of the link. The file is R-9201.htm, named after the
        ' sales order number.
        Assert.Contains("/Documents/R-9201.htm'", msPrint("Sales", 9201, CStr(lFormID)))
    End Sub

    <Fact>
    Public Sub RemoveDataCodesKeepsTheTextAfterTheCode()
        ' Only $CustomerNumber$ is removed. The spaces on both sides of it stay, which gives the
        ' two spaces, and the text after the code is kept whole.
        Assert.Equal("Kunde  am 5.3.", ToolFunctions.msRemoveDataCodes("Kunde $CustomerNumber$ am 5.3."))
    End Sub

    <Fact>
    Public Sub PrintOutputPrintsReportAddedByID()
        moData.mMakeCustomReports()
        Dim oOutput As New PrintOutput
        ' Report 9401 is the counting list from mMakeCustomReports. bAdd must report that it was
        ' added.
        Assert.True(oOutput.bAdd(9401))
        For Each oPrint As Print In oOutput
            ' Each print job gets the dialog parameters that the print page would otherwise read
            ' from DlgParams.
            oPrint.sReportParamsXML = PrintTests.msInventoryParams
        Next
        ' (.|\n)* lets the match run across line breaks, which a plain dot doesn't cross. The
        ' report title must come before product ST-100.
        Assert.Matches("Zählliste(.|\n)*ST-100", oOutput.fsHTML(moCore.oClientInfo).sString)
    End Sub

    ''' <summary>The barcode image of getBarcode.aspx reads back as its value, in the size asked.</summary>
    <Fact>
    Public Sub BarcodeImageReadsBackAsItsValue()
        ' A height given with a px suffix must still yield 50 pixels.
        Dim abyPng As Byte() = dorrador.Web.BarcodePage.gabyRender(New NameValueCollection From {{"ClientID", "x"}, {"Barcode", "R-9201"}, {"Width", "240"}, {"Height", "50px"}})
        Using oBitmap As New Bitmap(New IO.MemoryStream(abyPng))
            Assert.Equal(240, oBitmap.Width)
            Assert.Equal(50, oBitmap.Height)
            ' ZXing reads the rendered bars on its own, so the value only comes back if the bars
            ' encode R-9201.
            Assert.Equal("R-9201", New ZXing.BarcodeReader().Decode(oBitmap).Text)
        End Using
    End Sub

    ''' <summary>The text image of getTextImage.aspx: the text in its colour on a transparent image, turned by Flip.</summary>
    <Fact>
    Public Sub TextImageIsDrawnInItsColourAndTurned()
        ' Width 40 and Heigth 150 come back below as the bitmap's size. Flip turns the text within
        ' that upright frame.
        Dim abyPng As Byte() = dorrador.Web.TextImagePage.gabyRender(New NameValueCollection From {{"Text", "Muster"}, {"Color", "#FF0000"}, {"Font", "DejaVu Sans"},
                                                                                                {"FontSize", "20"}, {"Flip", "1"}, {"Heigth", "150"}, {"Width", "40"}})
        Using oBitmap As New Bitmap(New IO.MemoryStream(abyPng))
            Assert.Equal(40, oBitmap.Width)
            Assert.Equal(150, oBitmap.Height)
            ' Only fully opaque pixels are collected. Partly transparent edge pixels from
            ' anti-aliasing are left out.
            Dim colColours As New HashSet(Of Integer)
            For x As Integer = 0 To oBitmap.Width - 1
                For y As Integer = 0 To oBitmap.Height - 1
                    Dim oPixel As Color = oBitmap.GetPixel(x, y)
                    If oPixel.A = 255 Then colColours.Add(oPixel.ToArgb())
                Next
            Next
            ' Exactly one opaque colour, pure red, is allowed, so the text takes Color and nothing
            ' else is painted opaque.
            Assert.Equal({Color.Red.ToArgb()}, colColours.ToArray())
            ' The bottom-right corner stays fully transparent, so no background is filled.
            Assert.Equal(0, oBitmap.GetPixel(39, 149).A)
        End Using
    End Sub
End Class
