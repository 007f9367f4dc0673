Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.Print
Imports Xunit

''' <summary>Part 001: custom report maintenance, the print designer and the text helpers.</summary>
<Collection("Core")>
Public Class PrintDesignTests
    ''' <summary>
    ''' Unlike the PPS tests, these use the fixture's shared oClientInfo, so changes to the client
    ''' (not the database) carry over between tests.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    ''' <summary>
    ''' Every test here that does not need its own client settings works through this one
    ''' ClientInfo.
    ''' </summary>
    Private ReadOnly Property oClientInfo As ClientInfo
        Get
            Return moCore.oClientInfo
        End Get
    End Property

    Private Function mvntValue(ByVal sSQL As String, ByVal ParamArray avValues() As Object) As Object
        Return DataParams.gvntGetParamValue(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceDefault, Nothing, avValues)
    End Function

    ''' <summary>The cells of a section as "row:col" in order.</summary>
    Private Function msCells(ByVal lMemberID As Integer) As String
        ' Ordering by Row, then Col, makes the string stable, so a whole grid can be compared in
        ' one assertion. A section with no cells gives "".
        Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT Row, Col FROM tdPrintFormsMemberContent WHERE MemberID=@p0 ORDER BY Row, Col", PublicEnums.wfEnumDataSources.wfDataSourceDefault, lMemberID)
        Dim colCells As New List(Of String)
        Do While Not rs.EOF
            colCells.Add(rs("Row").sValue & ":" & rs("Col").sValue)
            rs.MoveNext()
        Loop
        Return String.Join(",", colCells)
    End Function

    ''' <summary>
    ''' The library functions take the posted dialog as an XML document, so the tests build it from
    ''' a string.
    ''' </summary>
    Private Function moDialog(ByVal sXml As String) As dorrador.Sys.Xml.XmlDocument
        Dim oXml As New dorrador.Sys.Xml.XmlDocument
        oXml.loadXML(sXml)
        Return oXml
    End Function

    ''' <summary>
    ''' An empty txtCurrReportID makes glReportSave create a report. Passing the returned ID saves
    ''' over the same report, which is why the second call must return the same ID.
    ''' </summary>
    <Fact>
    Public Sub CustomReportIsSavedCopiedAndDeleted()
        Dim lReportID As Integer = CustomReporting.glReportSave(oClientInfo, moDialog("<DlgParams><txtCurrReportID></txtCurrReportID><txtReportDesc>Lagerliste</txtReportDesc><txtDataSourceType>1</txtDataSourceType><cboBusinessData>CountingList</cboBusinessData><cboDataView></cboDataView><cboForm>3</cboForm></DlgParams>"))
        Assert.True(lReportID > 0)
        Assert.Equal("CountingList", mvntValue("SELECT ReportingPage FROM tdCustomReports WHERE ReportID=@p0", lReportID))
        Assert.Equal(lReportID, CustomReporting.glReportSave(oClientInfo, moDialog("<DlgParams><txtCurrReportID>" & lReportID & "</txtCurrReportID><txtReportDesc>Lagerliste 2</txtReportDesc><txtDataSourceType>1</txtDataSourceType><cboBusinessData>CountingList</cboBusinessData><cboDataView></cboDataView><cboForm>3</cboForm></DlgParams>")))
        Assert.Equal("Lagerliste 2", mvntValue("SELECT ReportDesc FROM tdCustomReports WHERE ReportID=@p0", lReportID))

        ' The copy with design gets its own form (with copied sections); the original keeps form 3.
        Dim lCopyID As Integer = CustomReporting.glReportCopy(oClientInfo, CStr(lReportID), "Meine Lagerliste", True)
        Dim lCopyFormID As Integer = CInt(mvntValue("SELECT FormID FROM tdCustomReports WHERE ReportID=@p0", lCopyID))
        Assert.NotEqual(3, lCopyFormID)
        ' The copy is expected to belong to "ADMIN", whatever owner the source report had.
        Assert.Equal("ADMIN", mvntValue("SELECT Owner FROM tdCustomReports WHERE ReportID=@p0", lCopyID))
        ' The copy's own form holds three section placements, taken over from form 3.
        Assert.Equal(3, CInt(mvntValue("SELECT COUNT(*) FROM tdPrintFormsSettings WHERE FormID=@p0", lCopyFormID)))

        ' Deleting with design removes the copy's own form; the original shares form 3 with nobody else
        ' but a copy without design shares it, so its deletion with design is refused.
        Assert.True(CustomReporting.gbReportDelete(oClientInfo, CStr(lCopyID), True))
        ' Deleting with design removed the copy's form row itself.
        Assert.Equal(0, CInt(mvntValue("SELECT COUNT(*) FROM tdPrintForms WHERE FormID=@p0", lCopyFormID)))
        Dim lSharedID As Integer = CustomReporting.glReportCopy(oClientInfo, CStr(lReportID), "", False)
        ' With an empty name, the copy is named "Kopie von_" followed by the source's description,
        ' which was changed to "Lagerliste 2" above.
        Assert.Equal("Kopie von_Lagerliste 2", mvntValue("SELECT ReportDesc FROM tdCustomReports WHERE ReportID=@p0", lSharedID))
        ' The shared copy uses form 3 just like the source report, so deleting it with design is
        ' refused. The report row stays, as the count of 1 shows.
        Assert.False(CustomReporting.gbReportDelete(oClientInfo, CStr(lSharedID), True))
        Assert.Equal(1, CInt(mvntValue("SELECT COUNT(*) FROM tdCustomReports WHERE ReportID=@p0", lSharedID)))
        Assert.True(CustomReporting.gbReportDelete(oClientInfo, CStr(lSharedID)))
        Assert.True(CustomReporting.gbReportDelete(oClientInfo, CStr(lReportID)))
        ' Both reports were deleted without design, so form 3 is left in place.
        Assert.Equal(1, CInt(mvntValue("SELECT COUNT(*) FROM tdPrintForms WHERE FormID=3")))
    End Sub

    ''' <summary>
    ''' A new section starts as one cell 1:1. The grid is then grown to 2 × 2 and a row is copied,
    ''' making 3 × 2. Deleting column 2 removes it from every row. Deleting row 2 removes the copied
    ''' row's predecessor, and the old row 3 is renumbered to 2, giving "1:1,2:1".
    ''' </summary>
    <Fact>
    Public Sub SectionGridRowsAndColumnsAreEdited()
        Dim lMemberID As Integer = ToolFunctions.gnCreateNewMember(oClientInfo, "Rasterprobe", "4")
        Assert.Equal("1:1", msCells(lMemberID))
        Assert.True(ToolFunctions.gbInsertSectionCol(oClientInfo, CStr(lMemberID), "1", "1"))
        Assert.True(ToolFunctions.gbInsertSectionRow(oClientInfo, CStr(lMemberID), "1", "1"))
        Assert.Equal("1:1,1:2,2:1,2:2", msCells(lMemberID))
        Assert.True(ToolFunctions.gbCopySectionRow(oClientInfo, CStr(lMemberID), "2", "1"))
        Assert.Equal("1:1,1:2,2:1,2:2,3:1,3:2", msCells(lMemberID))
        Assert.True(ToolFunctions.gbDeleteSectionCol(oClientInfo, CStr(lMemberID), "1", "2"))
        Assert.True(ToolFunctions.gbDeleteSectionRow(oClientInfo, CStr(lMemberID), "2", "1"))
        Assert.Equal("1:1,2:1", msCells(lMemberID))
    End Sub

    ''' <summary>Setting a parameter on all cells of a section keeps each cell's other parameters.</summary>
    <Fact>
    Public Sub SetParamsKeepsEachCellsOwnParams()
        Dim lMemberID As Integer = ToolFunctions.gnCreateNewMember(oClientInfo, "Parameterprobe", "4")
        ToolFunctions.gbInsertSectionCol(oClientInfo, CStr(lMemberID), "1", "1")
        ' Given a row and a column, gbSetParams changes only that cell. Without them, as for
        ' BGColor, it sets the parameter on all cells of the section.
        ToolFunctions.gbSetParams(oClientInfo, lMemberID, "ColWidth", "30", 1, 1)
        ToolFunctions.gbSetParams(oClientInfo, lMemberID, "ColWidth", "70", 1, 2)
        ToolFunctions.gbSetParams(oClientInfo, lMemberID, "BGColor", "red")
        Dim sParams1 As String = CStr(mvntValue("SELECT Params FROM tdPrintFormsMemberContent WHERE MemberID=@p0 AND Col=1", lMemberID))
        Dim sParams2 As String = CStr(mvntValue("SELECT Params FROM tdPrintFormsMemberContent WHERE MemberID=@p0 AND Col=2", lMemberID))
        ' Each cell keeps its own ColWidth after BGColor was set on all cells; gsGetTagValue reads
        ' one named tag out of a cell's Params.
        Assert.Equal("30", ToolFunctions.gsGetTagValue(sParams1, "ColWidth"))
        Assert.Equal("70", ToolFunctions.gsGetTagValue(sParams2, "ColWidth"))
        Assert.Equal("red", ToolFunctions.gsGetTagValue(sParams2, "BGColor"))
    End Sub

    ''' <summary>Swiss ESR check digit (modulo 10, recursive).</summary>
    <Theory>
    <InlineData("21000000000313947143000901", "7")>
    Public Sub CheckSum(ByVal sValue As String, ByVal sExpected As String)
        ' gsGetCheckSum returns the check digit as a string of one digit.
        Assert.Equal(sExpected, ToolFunctions.gsGetCheckSum(sValue))
    End Sub
    ''' <summary>
    ''' glString2Document stores an HTML string as a document, either as HTML or converted to PDF.
    ''' The file name comes from the title with its space dropped: "LS 4711" becomes LS4711.htm or
    ''' LS4711.pdf.
    ''' </summary>
    <Theory>
    <InlineData(False, "text/html")>
    <InlineData(True, "application/pdf")>
    Public Sub PrivateDocumentIsStoredWithPermission(ByVal bAsPDF As Boolean, ByVal sTypeDesc As String)
        Dim lDocID As Integer = ToolFunctions.glString2Document(oClientInfo, "<html><body>Lieferschein 4711</body></html>", True, "Lieferschein", "LS 4711", "", "Verkauf", "", bAsPDF)
        Assert.Equal(sTypeDesc, mvntValue("SELECT DocumentTypeDesc FROM tdDocuments WHERE DocumentID=@p0", lDocID))
        Assert.Equal(If(bAsPDF, "LS4711.pdf", "LS4711.htm"), mvntValue("SELECT DocumentPath FROM tdDocuments WHERE DocumentID=@p0", lDocID))
        ' Two approval rows for the new document in tsSecItemApprovals are expected under entity
        ' 6000.
        Assert.Equal(2, CInt(mvntValue("SELECT COUNT(*) FROM tsSecItemApprovals WHERE EntityID=6000 AND ItemID=@p0", lDocID)))
        Dim abyData As Byte() = dorrador.Sys.Document.DocStorage.galGetBinaryData(oClientInfo, lDocID)
        If bAsPDF Then
            ' A PDF file starts with the ASCII bytes "%PDF", so this shows the stored data really
            ' was converted.
            Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(abyData, 0, 4))
        Else
            Assert.Contains("Lieferschein 4711", Text.Encoding.UTF8.GetString(abyData))
        End If
    End Sub

    ''' <summary>
    ''' Storing a document as a file writes it under sDocPath, in a folder named after the current
    ''' database. A fresh ClientInfo is used so the changed sDocPath stays off the shared client.
    ''' </summary>
    <Fact>
    Public Sub FileDocumentIsWrittenBelowTheDocumentPath()
        Dim oClient As ClientInfo = moCore.goNewClientInfo()
        oClient.sDocPath = IO.Path.Combine(moCore.sDataFolder, "docs")
        ' The document folder is prepared through gbEnsureDatabases before the file is written.
        DatabaseSetup.gbEnsureDatabases("", oClient.sDocPath)
        Dim lDocID As Integer = ToolFunctions.glString2Document(oClient, "<html><body>Offerte 12</body></html>", False, "Offerte", "OF 12")
        Dim sFile As String = IO.Path.Combine(oClient.sDocPath, oClient.oClientProperties.sCurrentDatabase(True), "OF12.htm")
        Assert.Contains("Offerte 12", IO.File.ReadAllText(sFile))
        ' Only the file name is stored in DocumentPath; the folder comes from sDocPath and the
        ' database name.
        Assert.Equal("OF12.htm", mvntValue("SELECT DocumentPath FROM tdDocuments WHERE DocumentID=@p0", lDocID))
    End Sub
    ''' <summary>The cell macros of the print forms: conditions, formats, translations, barcodes and text images.</summary>
    <Theory>
    <InlineData("A|IF|2>3|THEN|gross|ELSE|klein|END|B", "AkleinB")>
    <InlineData("|IF|CH=CH|THEN|Schweiz|END|", "Schweiz")>
    <InlineData("|IF|CH<>CH|THEN|Ausland|END|!", "!")>
    <InlineData("A|IF|1=1|THEN|x|IF|2=2|THEN|y|END|z|END|B", "AxyzB")>
    <InlineData("A|IF|1=2|THEN|x|ELSE|y|IF|2=2|THEN|z|END|w|END|B", "AyzwB")>
    <InlineData("|IF|1=1|THEN|a|END| |IF|1=2|THEN|b|ELSE|c|END|", "a c")>
    <InlineData("Summe |FORMAT,0.00|1234.5|FORMATEND|", "Summe 1234.50")>
    <InlineData("Summe total |FORMAT,0.00|1234.5", "Summe total |0.00|1234.5")>
    <InlineData("$TRA$Rechnung$TRE$ 12", "Rechnung 12")>
    Public Sub CellMacros(ByVal sText As String, ByVal sExpected As String)
        ' The three steps run in this order: conditions first, then FORMAT blocks, then $TRA$
        ' translations. In "A|IF|1=2|THEN|x|ELSE|y|IF|2=2|THEN|z|END|w|END|B", the outer ELSE
        ' yields "y", the inner IF adds "z", and "w" follows, giving "AyzwB". A FORMAT without
        ' FORMATEND is not applied: only "FORMAT," is dropped, leaving "|0.00|1234.5".
        Dim sResult As String = ToolFunctions.gsTranslateActionText(oClientInfo, ToolFunctions.gsCheckFormats(oClientInfo, ToolFunctions.gsCheckConditions(oClientInfo, sText)))
        Assert.Equal(sExpected, sResult)
    End Sub

    <Fact>
    Public Sub BarcodesAndTextImagesBecomeImageLinks()
        Dim sBarcode As String = ToolFunctions.gsFillBarcodes(oClientInfo, "X$BARCODES$4711,2,1$BARCODEE$Y")
        ' The barcode macro becomes an IMG tag linking getBarcode.aspx with the client ID and
        ' Barcode=4711. The text on either side is kept.
        Assert.Matches("^X<IMG\s+SRC='[^']*/ie50/system/printvariants/getBarcode.aspx\?ClientID=[^&]*&Barcode=4711[^']*'[^>]*>Y$", sBarcode)
        Dim sImage As String = ToolFunctions.gsFillTextImages(oClientInfo, "$TEXTIMAGES$Hallo Welt;red;Arial;12;0;1;5$TEXTIMAGEE$")
        ' The semicolon-separated values map, in order, to Text, Color, Font, FontSize, Flip,
        ' Heigth and Width. The space in the text is URL-encoded as "+".
        Assert.Matches("^<IMG SRC='[^']*/getTextImage.aspx\?ClientID=[^&]*&Text=Hallo\+Welt&Color=red&Font=Arial&FontSize=12&Flip=0&Heigth=1&Width=5'>$", sImage)
    End Sub
    ''' <summary>
    ''' The grid is first made 2 × 2. Merging cell 1:1 with its right neighbour joins their texts
    ''' and sets ColSpan 2; splitting brings back 1:2. Inserting a field gives row 2 a third cell,
    ''' and deleting that cell returns to 2 × 2.
    ''' </summary>
    <Fact>
    Public Sub SectionFieldsAreMergedSplitInsertedAndDeleted()
        Dim lMemberID As Integer = ToolFunctions.gnCreateNewMember(oClientInfo, "Feldprobe", "4")
        ToolFunctions.gbInsertSectionCol(oClientInfo, CStr(lMemberID), "1", "1")
        ToolFunctions.gbInsertSectionRow(oClientInfo, CStr(lMemberID), "1", "1")
        ' Row 1's cells get the texts "Col1" and "Col2", so the merge can be checked to append the
        ' neighbour's text.
        DataParams.glParamExecute(oClientInfo, "UPDATE tdPrintFormsMemberContent SET ActionText='Col' + CONVERT(VARCHAR, Col) WHERE MemberID=@p0 AND Row=1", 0, lMemberID)
        Assert.True(ToolFunctions.gbMergeField(oClientInfo, CStr(lMemberID), "1", "1"))
        Assert.Equal("1:1,2:1,2:2", msCells(lMemberID))
        Assert.Equal("Col1Col2", mvntValue("SELECT ActionText FROM tdPrintFormsMemberContent WHERE MemberID=@p0 AND Row=1", lMemberID))
        Assert.Equal("2", ToolFunctions.gsGetTagValue(CStr(mvntValue("SELECT Params FROM tdPrintFormsMemberContent WHERE MemberID=@p0 AND Row=1", lMemberID)), "ColSpan"))
        Assert.True(ToolFunctions.gbSplitField(oClientInfo, CStr(lMemberID), "1", "1"))
        Assert.Equal("1:1,1:2,2:1,2:2", msCells(lMemberID))
        Assert.True(ToolFunctions.gbInsertSectionField(oClientInfo, CStr(lMemberID), "2", "1"))
        Assert.Equal("1:1,1:2,2:1,2:2,2:3", msCells(lMemberID))
        Assert.True(ToolFunctions.gbDelSectionField(oClientInfo, CStr(lMemberID), "2", "3"))
        Assert.Equal("1:1,1:2,2:1,2:2", msCells(lMemberID))
    End Sub

    ''' <summary>Sections are placed on a form and removed; a section or form still in use is kept.</summary>
    <Fact>
    Public Sub FormMembershipAndDeletion()
        Dim lFormID As Integer = ToolFunctions.gnCreateNewForm(oClientInfo, "Lieferschein")
        Dim lHeadID As Integer = ToolFunctions.gnCreateNewMember(oClientInfo, "Kopf", "4")
        Dim lFootID As Integer = ToolFunctions.gnCreateNewMember(oClientInfo, "Fuss", "5")
        Assert.True(ToolFunctions.gbSetFormMember(oClientInfo, CStr(lFormID), CStr(lHeadID), "1"))
        Assert.True(ToolFunctions.gbSetFormMember(oClientInfo, CStr(lFormID), CStr(lFootID), "2"))
        ' gbInsertSectionAfter places the same head section once more after sequence 1, so one
        ' section can appear on a form twice.
        Assert.True(ToolFunctions.gbInsertSectionAfter(oClientInfo, CStr(lFormID), CStr(lHeadID), "1"))
        Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT MemberID FROM tdPrintFormsSettings WHERE FormID=@p0 ORDER BY Sequence", 0, lFormID)
        Dim colMembers As New List(Of Integer)
        Do While Not rs.EOF
            colMembers.Add(rs("MemberID").lValue)
            rs.MoveNext()
        Loop
        Assert.Equal(New List(Of Integer) From {lHeadID, lHeadID, lFootID}, colMembers)
        ' Removing the reference at sequence 2 leaves the head at 1 and the foot at 2.
        Assert.True(ToolFunctions.gbDelSectionRef(oClientInfo, CStr(lFormID), CStr(lHeadID), "2"))
        ' The foot section is still placed on the form, so deleting it is refused.
        Assert.False(ToolFunctions.gbDeleteSection(oClientInfo, CStr(lFootID)))

        Assert.False(ToolFunctions.gbCheckFormIsUsed(oClientInfo, CStr(lFormID)))
        ' A customer whose PrintVariants holds the form ID makes the form count as used. The
        ' errors are cleared before the check, so the message asserted next comes from that check
        ' alone.
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tdCustomers (CustomerID, CustomerNumber, PrintVariants) VALUES (9801, 'K-9801', @p0)", 0, lFormID)
        oClientInfo.oErrors.bClear()
        Assert.True(ToolFunctions.gbCheckFormIsUsed(oClientInfo, CStr(lFormID)))
        Assert.Contains("bei Kunden verwendet", oClientInfo.oErrors.sErrText)
        oClientInfo.oErrors.bClear()
        ' The customer is removed again, so the form is no longer in use and can be deleted.
        DataParams.glParamExecute(oClientInfo, "DELETE FROM tdCustomers WHERE CustomerID=9801", 0)

        ' After the form is deleted, the foot section is no longer placed anywhere, so its
        ' deletion now succeeds and removes its cells, leaving msCells empty.
        Assert.True(ToolFunctions.gbDeleteForm(oClientInfo, CStr(lFormID)))
        Assert.True(ToolFunctions.gbDeleteSection(oClientInfo, CStr(lFootID)))
        Assert.Equal("", msCells(lFootID))
    End Sub
    ''' <summary>Forms and sections through the PrintServices wrappers: create, save, copy, export and import.</summary>
    <Fact>
    Public Sub FormsAndSectionsAreExportedImportedAndCopied()
        ' The page size "0;10;5" saved here is checked again on the imported form.
        Dim lFormID As Integer = ToolFunctions.gnCreateNewForm(oClientInfo, "Etikett", "0")
        Assert.True(ToolFunctions.gbFormSave(oClientInfo, CStr(lFormID), moDialog("<DlgParams><FormDesc>Etikett gross</FormDesc><PageSize>0;10;5</PageSize></DlgParams>")))
        Dim lMemberID As Integer = ToolFunctions.gnCreateNewMember(oClientInfo, "Etikett Kopf", "4")
        ' A new section is expected to pass gbCheckSectionContent before any cells are added.
        Assert.True(ToolFunctions.gbCheckSectionContent(oClientInfo, CStr(lMemberID), "0"))
        ToolFunctions.gbInsertSectionCol(oClientInfo, CStr(lMemberID), "1", "1")
        ToolFunctions.gbSetFormMember(oClientInfo, CStr(lFormID), CStr(lMemberID), "1")
        Assert.True(ToolFunctions.gbSectionSave(oClientInfo, CStr(lFormID), CStr(lMemberID), moDialog("<DlgParams><MemberDesc>Adresse</MemberDesc><PageDisplayParams>1</PageDisplayParams></DlgParams>")))
        Dim sSectionOnForm As String = ToolFunctions.gsGetSectionXML(oClientInfo, CStr(lFormID), CStr(lMemberID))
        Assert.Contains("MemberDesc=""Adresse""", sSectionOnForm)
        Assert.Contains("PageDisplayParams=""1""", sSectionOnForm)

        ' A section's cells go into another section; a copy has cells of its own.
        Dim sSection As String = ToolFunctions.gsSectionExport(oClientInfo, lMemberID)
        Dim lOtherID As Integer = ToolFunctions.gnCreateNewMember(oClientInfo, "Leer", "4")
        ' Importing the exported section into an empty one gives it the same 1 × 2 grid.
        Assert.True(ToolFunctions.gbSectionImport(oClientInfo, CStr(lOtherID), moDialog(sSection)))
        Assert.Equal("1:1,1:2", msCells(lOtherID))
        Dim lCopyID As Integer = ToolFunctions.gnCopySection(oClientInfo, CStr(lMemberID), "Adresse Kopie")
        Assert.Equal("1:1,1:2", msCells(lCopyID))

        ' An exported form comes back as a new form with its sections in their order.
        Dim sForm As String = ToolFunctions.gsFormExport(oClientInfo, lFormID)
        Assert.Contains("FormDesc=""Etikett gross""", sForm)
        ' The import makes a new form named "Etikett Import". MAX(FormID) picks the newest one in
        ' case an earlier run in the shared database left one with that name.
        Assert.True(ToolFunctions.gbFormImport(oClientInfo, moDialog(sForm), 0, False, "Etikett Import"))
        Dim lImportID As Integer = CInt(mvntValue("SELECT MAX(FormID) FROM tdPrintForms WHERE FormDesc='Etikett Import'"))
        Assert.Equal("0;10;5", mvntValue("SELECT PageSize FROM tdPrintForms WHERE FormID=@p0", lImportID))
        Assert.Equal(1, CInt(mvntValue("SELECT COUNT(*) FROM tdPrintFormsSettings WHERE FormID=@p0", lImportID)))
        ' The imported form holds one section, and it has the source's 1 × 2 grid and DesignType.
        Dim lImportMemberID As Integer = CInt(mvntValue("SELECT MemberID FROM tdPrintFormsSettings WHERE FormID=@p0", lImportID))
        Assert.Equal("1:1,1:2", msCells(lImportMemberID))
        Assert.Equal(mvntValue("SELECT DesignType FROM tdPrintFormMembers WHERE MemberID=@p0", lMemberID), mvntValue("SELECT DesignType FROM tdPrintFormMembers WHERE MemberID=@p0", lImportMemberID))

        ' A copy with sections gets new sections; without, it shares them.
        Dim lShared As Integer = ToolFunctions.gnCopyForm(oClientInfo, CStr(lFormID), "Etikett 2")
        Assert.Equal(lMemberID, CInt(mvntValue("SELECT MemberID FROM tdPrintFormsSettings WHERE FormID=@p0", lShared)))
        Dim lOwn As Integer = ToolFunctions.gnCopyForm(oClientInfo, CStr(lFormID), "Etikett 3", True)
        Assert.NotEqual(lMemberID, CInt(mvntValue("SELECT MemberID FROM tdPrintFormsSettings WHERE FormID=@p0", lOwn)))
    End Sub

    ''' <summary>The print variant settings of a job are saved from the posted dialog.</summary>
    <Fact>
    Public Sub PrintVariantConfigIsSaved()
        ' The fixed job IDs are cleared first so the test can run again in the shared database.
        DataParams.glParamExecute(oClientInfo, "DELETE FROM tdPrintVariantsConfig WHERE JobID IN (9701, 9702)", 0)
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tdPrintVariantsConfig (JobID, EntityName, JobDesc, PrintType, FormID) VALUES (9701, 'SalesOrders9', 'Rechnung', 'Direct', 1)", 0)
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tdPrintVariantsConfig (JobID, EntityName, JobDesc, PrintType, FormID) VALUES (9702, 'SalesOrders9', 'Lieferschein', 'Direct', 1)", 0)
        ' Each posted field carries the job ID as a suffix. Only job 9701 is posted, and radioMode
        ' optBatch is expected to be stored as PrintType "Batch".
        Dim sJob As String = "<radioMode_9701>optBatch</radioMode_9701><chkServer_9701>0</chkServer_9701><cboForm_9701>2</cboForm_9701><cboReport_9701></cboReport_9701>" &
            "<cboBatches_9701>7</cboBatches_9701><chkPreview_9701>-1</chkPreview_9701><txtCustomerIDFrom_9701>K-1</txtCustomerIDFrom_9701><txtCustomerIDTo_9701>K-9</txtCustomerIDTo_9701>" &
            "<cboCustomerGroups_9701></cboCustomerGroups_9701><cboDivisions_9701></cboDivisions_9701><txtEmailTo_9701></txtEmailTo_9701><txtEmailSubject_9701></txtEmailSubject_9701>" &
            "<txtPrintInfoText_9701>Kopie</txtPrintInfoText_9701><chkIsNegativ_9701>0</chkIsNegativ_9701>"
        Assert.True(ToolFunctions.gbConfigSave(oClientInfo, moDialog("<Call><Params><DlgParams><txtEntityName>SalesOrders9</txtEntityName>" & sJob & "</DlgParams></Params></Call>")))
        Dim rs As Recordset = DataParams.grsGetParamRecordset(oClientInfo, "SELECT PrintType, FormID, BatchID, Preview, CustomerFrom, PrintInfoText FROM tdPrintVariantsConfig WHERE JobID=9701", 0)
        Assert.Equal("Batch|2|7|-1|K-1|Kopie", String.Join("|", {rs("PrintType").sValue, rs("FormID").sValue, rs("BatchID").sValue, rs("Preview").sValue, rs("CustomerFrom").sValue, rs("PrintInfoText").sValue}))
        ' A job without posted values keeps its settings.
        Assert.Equal("Direct", mvntValue("SELECT PrintType FROM tdPrintVariantsConfig WHERE JobID=9702"))
    End Sub
    ''' <summary>User attributes of orders and positions become insertable data codes of the designer.</summary>
    <Fact>
    Public Sub UserFieldsBecomeDesignerActions()
        DataParams.glParamExecute(oClientInfo, "DELETE FROM tdAttributes WHERE AttributeName IN ('Dringend', 'Farbe9')", 0)
        DataParams.glParamExecute(oClientInfo, "DELETE FROM tdAttributeTargets WHERE AttributeName IN ('Dringend', 'Farbe9')", 0)
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tdAttributes (AttributeName, AttributeDesc, AttributeType) VALUES ('Dringend', 'Eilauftrag', 8)", 0)
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tdAttributes (AttributeName, AttributeDesc, AttributeType) VALUES ('Farbe9', 'Farbe', 1)", 0)
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tdAttributeTargets (AttributeName, AttributeEntity) VALUES ('Dringend', 3000)", 0)
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tdAttributeTargets (AttributeName, AttributeEntity) VALUES ('Farbe9', 4100)", 0)
        ' gbAddUserFields turns each attribute into a designer action "$Attribute_<name>,<flag>$".
        ' The checks expect 'Dringend' in group 993 with its description, 'Farbe9' in group 990,
        ' and four action groups, 990 to 993.
        Assert.True(ToolFunctions.gbAddUserFields(oClientInfo, "101", "0"))
        Assert.Equal("1|993|Eilauftrag", String.Join("|", {CStr(mvntValue("SELECT MemberTypeID FROM tdPrintFormsActions WHERE ActionText='$Attribute_Dringend,1$'")), CStr(mvntValue("SELECT GroupID FROM tdPrintFormsActions WHERE ActionText='$Attribute_Dringend,1$'")), CStr(mvntValue("SELECT ActionDesc FROM tdPrintFormsActions WHERE ActionText='$Attribute_Dringend,1$'"))}))
        Assert.Equal(990, CInt(mvntValue("SELECT GroupID FROM tdPrintFormsActions WHERE ActionText='$Attribute_Farbe9,0$'")))
        Assert.Equal(4, CInt(mvntValue("SELECT COUNT(*) FROM tdPrintFormsActionGroups WHERE GroupID BETWEEN 990 AND 993")))
    End Sub

    ''' <summary>A data view report copied with its design gets its own copy of the user data view.</summary>
    <Fact>
    Public Sub DataViewReportIsCopiedWithItsDataView()
        ' The data view, its fields and the report all use the fixed ID 9851, so leftovers from an
        ' earlier run are deleted first.
        DataParams.glParamExecute(oClientInfo, "DELETE FROM tdUserDataViews WHERE UserDataViewID=9851", 0)
        DataParams.glParamExecute(oClientInfo, "DELETE FROM tdUserDataViewFields WHERE UserDataViewID=9851", 0)
        DataParams.glParamExecute(oClientInfo, "DELETE FROM tdCustomReports WHERE ReportID=9851", 0)
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tdUserDataViews (UserDataViewID, DataViewName, UserDataViewDesc, Owner) VALUES (9851, 'Customers', 'Orte', 'ADMIN')", 0)
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tdUserDataViewFields (UserDataViewID, FieldName, FieldIndex) VALUES (9851, 'CustomerAddresses.City', 1)", 0)
        DataParams.glParamExecute(oClientInfo, "INSERT INTO tdCustomReports (ReportID, ReportDesc, DataSourceType, UserDataViewID, FormID, CreateMenu) VALUES (9851, 'Orte', 2, 9851, 3, 0)", 0)
        ' Copying with design also copies the report's user data view. The copy's view gets the
        ' new report name as its description, and the field list is taken over.
        Dim lCopyID As Integer = CustomReporting.glReportCopy(oClientInfo, "9851", "Orte 2", True)
        Dim lViewID As Integer = CInt(mvntValue("SELECT UserDataViewID FROM tdCustomReports WHERE ReportID=@p0", lCopyID))
        Assert.NotEqual(9851, lViewID)
        Assert.Equal("Orte 2", mvntValue("SELECT UserDataViewDesc FROM tdUserDataViews WHERE UserDataViewID=@p0", lViewID))
        Assert.Equal("CustomerAddresses.City", mvntValue("SELECT FieldName FROM tdUserDataViewFields WHERE UserDataViewID=@p0", lViewID))
    End Sub
End Class
