' Turns a sales order, purchase order, report or reminder into a stored document, and holds a few
' unrelated helpers. glCreateOrderDocument looks up the order number, language and default
' description for the given type, sets the session print mode, and fetches the rendered HTML from
' DataFunctions.gfsGetOrderHTML. It then reads the page size of the print form and passes
' everything to glString2Document. glString2Document either stores the bytes in DocStorage with
' access approvals (private) or writes a file under the client document path, and in both cases
' adds a tdDocuments row whose ID is returned. The other functions parse numbers, repeat strings,
' build a combobox recordset of data-view groups and join member data codes.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.FileFunctions
Imports dorrador.Sys.Main
Imports System.IO
Imports dorrador.Sys.FileObjects
Imports System.Web
Imports dorrador.Sys.Print
Imports dorrador.Sys.Document
Imports dorrador.Sys.DataViews

Partial Public Class ToolFunctions

    '---------------------------------------------------------------------------------
    ' Task      : transfer an order as html page to the documents 
    '
    '------------Parameters---- Aenderungen-------------------------------------------
    ' lOrderType:Salesorders  lOrderID:Salesorders.OrderID    lFormID:auto (tdPrintForms.FormID)
    ' lOrderType:Purchaseorder lOrderID:Purchaseorder.OrderID lFormID:auto (tdPrintForms.FormID)
    ' lOrderType:Report lOrderID:tdCustomreports.ReportID lFormID:according to report definitions in tdCustomReports.FormID
    '---------------------------------------------------------------------------------
    Public Shared Function glCreateOrderDocument(ByVal oClientInfo As ClientInfo, ByVal lOrderID As Integer, ByVal lFormID As Integer, ByVal lOrderType As wfEnumOrderType,
                              Optional ByVal bPrivate As Boolean = True, _
                              Optional ByVal sDocumentDesc As String = "", _
                              Optional ByVal sUserGroupAll As String = "", _
                              Optional ByVal sUserGroupRead As String = "", _
                                  Optional ByVal bAsPDF As Boolean = False) As Integer

        Dim sOrderHTML As FastString
        Dim sHTML As FastString = New FastString
        Dim lAddressID As Integer
        Dim lRecID As Integer
        Dim sOrderType As String
        Dim sOrderNumber As String = ""
        Dim sFileName As String = ""
        Dim sLanguage As String = ""
        Dim lCustomerID As Integer 'for reminders
        Dim lLevelID As Integer
        Dim sReminderLanguage As String
        Dim sunit As String
        Dim sPageSize As String
        Dim sPageWidth As String
        Dim sPageHeight As String
        Dim dPageWidth, dPageHeight As Decimal

        sOrderType = ""
        sLanguage = ""

        ' Maps the enum to a text key. An enum value outside these four leaves sOrderType empty,
        ' so no case below matches and no number, language or description is loaded.
        Select Case lOrderType
            Case wfEnumOrderType.Purchase
                sOrderType = "Purchase"
            Case wfEnumOrderType.Sales
                sOrderType = "Sales"
            Case wfEnumOrderType.Report
                sOrderType = "Report"
            Case wfEnumOrderType.Reminder
                sOrderType = "Reminder"
        End Select

        Select Case sOrderType
            Case "Sales", "SalesOrders"
                sOrderType = "Sales"

                ' The order number becomes both the file name (spaces removed) and the suffix of
                ' the default description. For example, "SO 1001" gives the description
                ' "<translated Verkaufsbeleg>_SO 1001" and the file name "SO1001".
                sOrderNumber = gsGetDBValue(oClientInfo, "Ordernumber", "tdSalesOrders", "OrderID=" & lOrderID)
                sLanguage = gsGetDBValue(oClientInfo, "Language", "tdSalesOrders", "OrderID=" & lOrderID)

                lAddressID = glGetDBValue(oClientInfo, "AddressID", "tdSalesOrders", "OrderID=" & lOrderID)

                If sDocumentDesc = "" Then
                    sDocumentDesc = gsTranslateUserLanguage(oClientInfo, "Verkaufsbeleg", sLanguage) & "_" & sOrderNumber
                End If

            Case "Purchase", "PurchaseOrders"
                sOrderType = "Purchase"

                sOrderNumber = gsGetDBValue(oClientInfo, "Ordernumber", "tdPurchaseOrders", "OrderID=" & lOrderID)
                sLanguage = gsGetDBValue(oClientInfo, "Language", "tdPurchaseOrders", "OrderID=" & lOrderID)

                lAddressID = glGetDBValue(oClientInfo, "AddressID", "tdPurchaseOrders", "OrderID=" & lOrderID)

                If sDocumentDesc = "" Then
                    sDocumentDesc = gsTranslateUserLanguage(oClientInfo, "Einkaufsbeleg", sLanguage) & "_" & sOrderNumber
                End If

            Case "Report"
                sOrderType = "Report"

                sOrderNumber = gsGetDBValue(oClientInfo, "ReportDesc", "tdCustomReports", "ReportID=" & lOrderID)
                ' For reports the caller's lFormID is overwritten with the form defined on the
                ' report, so the argument has no effect for this type.
                lFormID = glGetDBValue(oClientInfo, "FormID", "tdCustomReports", "ReportID=" & lOrderID)

                If sDocumentDesc = "" Then
                    sDocumentDesc = gsTranslate(oClientInfo, "Bericht") & "_" & sOrderNumber
                End If

            ' Reminders set no order number, so sFileName stays empty. File storage then falls
            ' back to Order.htm, or Order.pdf as PDF.
            Case "Reminder"
                ' The customer comes from the reminder result, and the address comes from that
                ' customer. Both default to 0 when no row is found.
                lCustomerID = glGetDBValue(oClientInfo, "CustomerID", "tdReminderResults", "ReminderID=" & lOrderID, 0)
                lAddressID = glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" & lCustomerID, 0)

                If sDocumentDesc = "" Then
                    ' The default description is the reminder text title that matches the
                    ' reminder's level and its own language.
                    lLevelID = glGetDBValue(oClientInfo, "LevelID", "tdReminderResults", "ReminderID=" & lOrderID, 0)
                    sReminderLanguage = gsGetDBValue(oClientInfo, "Language", "tdReminderResults", "ReminderID=" & lOrderID)
                    sDocumentDesc = gsGetDBValue(oClientInfo, "Title", "tdReminderTexts", "LevelID=" & lLevelID & " AND Language=" & gsStr2Sql(sReminderLanguage))
                End If
        End Select

        ' The print mode in the session cache is written on every call, -1 for PDF and 0 for HTML,
        ' before the HTML is rendered. A PDF mode set by an earlier call therefore does not carry
        ' over.
        If bAsPDF = True Then
            oClientInfo.oSessionCache.gbSetValue("AspPrint", "Mode", "Pdf", -1)
        Else
            oClientInfo.oSessionCache.gbSetValue("AspPrint", "Mode", "Pdf", 0)
        End If

        sOrderHTML = DataFunctions.gfsGetOrderHTML(oClientInfo, lOrderID, lFormID, sOrderType, False)
        ' Form 0 is the form the print engine chose; its page size is read below.
        If lFormID = 0 Then lFormID = ClientValues.glGetClientValue(oClientInfo, "CurrentPrintForm", 0)
        ' Only HTML output gets a doctype and a UTF-8 meta header in front of the rendered body.
        ' The combined text then replaces sOrderHTML, while PDF output keeps the raw rendered
        ' HTML.
        If bAsPDF = False Then
            sHTML.bAppend("<!DOCTYPE HTML PUBLIC ""-//IETF//DTD HTML//EN""><HTML><head><meta http-equiv=""content-type"" content=""text/html;CHARSET=UTF-8"">")
            sHTML.bAppend(sOrderHTML.sString)
            sOrderHTML = sHTML
        End If

        ' For reminders sOrderNumber is empty, so the file name is empty too.
        sFileName = Replace(sOrderNumber, " ", "")
        ' If no description was found either, for example a reminder without a matching title, the
        ' order number is used; for a reminder that is empty as well.
        If sDocumentDesc = "" Then sDocumentDesc = sOrderNumber

        sunit = "cm"

        ' PageSize is semicolon-separated text whose parts at index 1 and 2 are the width and
        ' height in cm. With fewer than three parts the Split index throws, and the same row is
        ' read twice.
        sPageSize = Split(gsGetDBValue(oClientInfo, "PageSize", "tdPrintForms", "FormID=" & lFormID), ";")(1)  'only Width in cm
        ' Commas are first normalised to points. For example, a PageSize of "x;21,0;29,7" gives
        ' the width "21.0" and the height "29.7".
        sPageWidth = Replace(sPageSize, ",", ".")
        sPageHeight = Replace(Split(gsGetDBValue(oClientInfo, "PageSize", "tdPrintForms", "FormID=" & lFormID), ";")(2), ",", ".")

        ' The separator is then set for the culture: de-DE turns "21.0" back into "21,0", while
        ' de-CH and all other cultures pass "21.0" unchanged to gcCCur.
        If System.Threading.Thread.CurrentThread.CurrentCulture.Name = "de-DE" Then
            dPageWidth = gcCCur(Replace(sPageWidth, ".", ","))
            dPageHeight = gcCCur(Replace(sPageHeight, ".", ","))
        ElseIf System.Threading.Thread.CurrentThread.CurrentCulture.Name = "de-CH" Then
            dPageWidth = gcCCur(Replace(sPageWidth, ",", "."))
            dPageHeight = gcCCur(Replace(sPageHeight, ",", "."))
        Else
            dPageWidth = gcCCur(sPageWidth)
            dPageHeight = gcCCur(sPageHeight)
        End If

        ' The document group argument is left out, so it defaults to empty. The new tdDocuments
        ' record ID is the function result.
        lRecID = glString2Document(oClientInfo, sOrderHTML, bPrivate, sDocumentDesc, sFileName, , sUserGroupAll, sUserGroupRead, bAsPDF, dPageWidth, dPageHeight)
        glCreateOrderDocument = lRecID

    End Function


    '---------------------------------------------------------------------------------
    ' Task      : creates a PDF / HTML document out of a def form
    '---------------------------------------------------------------------------------
    Public Shared Function glString2Document(ByVal oClientInfo As ClientInfo, ByVal sHTML As String, ByVal bPrivate As Boolean, _
         ByVal sDocumentDesc As String, _
                                               ByVal sFileName As String, _
                                               Optional ByVal sDocumentGroup As String = "", _
                                                Optional ByVal sUserGroupAll As String = "", _
                                               Optional ByVal sUserGroupRead As String = "", _
                                               Optional ByVal bAsPDF As Boolean = False, _
                                               Optional ByVal dPageWidth As Decimal = 21, _
                                               Optional ByVal dPageHeight As Decimal = 29) As Integer

        ' Wraps the string in a FastString and delegates to the overload below. The page size
        ' defaults to 21 x 29 cm.
        Dim ofsHTML = New FastString
        ofsHTML.bAppend(sHTML)

        Return glString2Document(oClientInfo, ofsHTML, bPrivate, sDocumentDesc, sFileName, sDocumentGroup, sUserGroupAll, sUserGroupRead, bAsPDF, dPageWidth, dPageHeight)
    End Function

    Public Shared Function glString2Document(ByVal oClientInfo As ClientInfo, ByVal ofsHTML As FastString, ByVal bPrivate As Boolean, _
                                                   ByVal sDocumentDesc As String, _
                                               ByVal sFileName As String, _
                                               Optional ByVal sDocumentGroup As String = "", _
                                               Optional ByVal sUserGroupAll As String = "", _
                                               Optional ByVal sUserGroupRead As String = "", _
                                               Optional ByVal bAsPDF As Boolean = False, _
                                               Optional ByVal dPageWidth As Decimal = 21, _
                                               Optional ByVal dPageHeight As Decimal = 29) As Integer

        Dim sSQL As String
        Dim sApprovalSQL As String
        Dim sHTMLsteam As Byte()
        Dim lDocID As Integer
        Dim lRecID As Integer
        Dim sExt As String = ""

        Dim oPDF As PdfDocument.PDFDocument


        ' An extension is added only when the name contains no dot anywhere. For example,
        ' "SO.1001" gets no extension, while "SO1001" becomes "SO1001.pdf" or "SO1001.htm".
        If InStr(1, sFileName, ".") > 0 Then
            'file extension submitted
        Else
            If bAsPDF = True Then
                sExt = ".pdf"
            Else
                sExt = ".htm"
            End If
        End If

        ' bPrivate chooses the storage. Private content goes into DocStorage and is linked through
        ' PrivateDocID with approval rows, while otherwise a file is written to disk.
        If bPrivate Then
            If bAsPDF Then
                ' Fonts, page size and margins are applied to the PDF object before the HTML is
                ' written and the stream is taken.
                oPDF = New PdfDocument.PDFDocument

                If gbCBool(gvntGetGeneralProperty(oClientInfo, "EmbedFontsInPDF")) = True Then
                    oPDF.gbEmbedSystemFonts(oClientInfo)
                End If

                ' A4 is used only when both sizes are 0. The overload defaults of 21 x 29 are not
                ' zero, so A4 appears only when a caller passes 0 for both.
                If dPageWidth = 0 And dPageHeight = 0 Then
                    oPDF.PageFormat = PdfDocument.PDFDocument.wfEnumPageFormats.PdfPageSize_A4 '-- Default
                Else
                    oPDF.dPageWidthCM = dPageWidth
                    oPDF.dPageHeightCM = dPageHeight
                End If

                ' Margins come from general properties, in cm, converted with gcCCur.
                oPDF.dPageLeftMargin = gcCCur(gvntGetGeneralProperty(oClientInfo, "PDFMarginLeftCM"))
                oPDF.dPageRightMargin = gcCCur(gvntGetGeneralProperty(oClientInfo, "PDFMarginRightCM"))
                oPDF.dPageTopMargin = gcCCur(gvntGetGeneralProperty(oClientInfo, "PDFMarginTopCM"))
                oPDF.dPageBottomMargin = gcCCur(gvntGetGeneralProperty(oClientInfo, "PDFMarginBottomCM"))

                ' In private storage the HTML goes to the PDF writer unchanged. Only the file
                ' path below replaces € with &euro;.
                oPDF.bWriteHTML(ofsHTML.sString)

                If gbCBool(gvntGetGeneralProperty(oClientInfo, "ProtectedPDF")) = True Then
                    oPDF.bProtect = True
                End If
                ' The PDF bytes are taken before bClear releases the document.
                sHTMLsteam = oPDF.oPDFStream()

                oPDF.bClear()
                oPDF = Nothing
            Else
                ' HTML is stored as UTF-8 bytes, which matches the charset meta tag that
                ' glCreateOrderDocument adds.
                sHTMLsteam = System.Text.Encoding.UTF8.GetBytes(ofsHTML.sString)
            End If

            ' The binary content is stored first, because its ID is written into the PrivateDocID
            ' column of the document row.
            lDocID = DocStorage.glStoreBinary(oClientInfo, sHTMLsteam)

            ' The same record ID is used as the DocumentID and as the ItemID of every approval row
            ' below.
            lRecID = RecordID.glGetNextRecordID(oClientInfo, "tdDocuments")

            ' DocumentType is 4 with "application/pdf" for PDF, or 1 with "text/html" for HTML.
            ' DivisionNR is 0, and DocumentPath holds only the name and extension even though the
            ' content lives in DocStorage.
            sSQL = "INSERT tdDocuments (DocumentID, UserName,CreationDate,DocumentType,DocumentTypeDesc,DocumentDesc,DivisionNR,DocumentPath,PrivateDocID,DocumentGroup)" & _
                            " VALUES( " & lRecID & "," & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," _
                            & gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) & "," & IIf(bAsPDF, "4", "1") & "," & gsStr2Sql(IIf(bAsPDF, "application/pdf", "text/html")) & "," & gsStr2Sql(sDocumentDesc) & ",0," & gsStr2Sql(Replace(sFileName, " ", "") & sExt) & "," & lDocID & "," & gsStr2Sql(sDocumentGroup) & ")"

            glDBExecute(oClientInfo, sSQL)

            ' A template whose $1$ to $5$ placeholders are replaced per insert. EntityID is 6000
            ' in all three inserts.
            sApprovalSQL = "INSERT tsSecItemApprovals (EntityID,ItemID,UserName,UserType,Permission)" & _
                    " VALUES ($1$,$2$,$3$,$4$,$5$)"

            ' Each group gets a row with UserType -1: Permission 1 for the full-access group and 3
            ' for the read group. An empty group name skips its row.
            If sUserGroupAll <> "" Then
                sSQL = Replace(sApprovalSQL, "$1$", "6000")
                sSQL = Replace(sSQL, "$2$", lRecID)
                sSQL = Replace(sSQL, "$3$", gsStr2Sql(sUserGroupAll))
                sSQL = Replace(sSQL, "$4$", "-1")
                sSQL = Replace(sSQL, "$5$", "1")

                glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceDefault)
            End If

            If sUserGroupRead <> "" Then
                sSQL = Replace(sApprovalSQL, "$1$", "6000")
                sSQL = Replace(sSQL, "$2$", lRecID)
                sSQL = Replace(sSQL, "$3$", gsStr2Sql(sUserGroupRead))
                sSQL = Replace(sSQL, "$4$", "-1")
                sSQL = Replace(sSQL, "$5$", "3")

                glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceDefault)
            End If

            ' The creating user always gets a row with UserType 0 and Permission 1. Any error from
            ' this insert is caught without action, so the record ID is still returned.
            Try
                sSQL = Replace(sApprovalSQL, "$1$", "6000")
                sSQL = Replace(sSQL, "$2$", lRecID)
                sSQL = Replace(sSQL, "$3$", gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser))
                sSQL = Replace(sSQL, "$4$", "0")
                sSQL = Replace(sSQL, "$5$", "1")

                glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfDataSourceDefault)
            Catch ex As Exception
            End Try

        Else 'Store as file

            ' The target folder is the client document path plus a subfolder for the current
            ' database.
            Dim oFS As New FileSystem
            Dim sDocPath As String = oClientInfo.sDocPath & "\" & oClientInfo.oClientProperties.sCurrentDatabase(True)

            If sFileName <> "" Then
                sDocPath = sDocPath & "\" & Replace(sFileName, " ", "") & sExt
            Else
                ' With an empty name every call targets the same Order.htm or Order.pdf path in
                ' that folder.
                sDocPath = sDocPath & "\Order" & sExt
                ' The record names the file written.
                sFileName = "Order"
            End If

            If bAsPDF Then
                oPDF = New PdfDocument.PDFDocument

                If gbCBool(gvntGetGeneralProperty(oClientInfo, "EmbedFontsInPDF")) = True Then
                    oPDF.gbEmbedSystemFonts(oClientInfo)
                End If
                If dPageWidth = 0 And dPageHeight = 0 Then
                    oPDF.PageFormat = PdfDocument.PDFDocument.wfEnumPageFormats.PdfPageSize_A4 '-- Default
                Else
                    oPDF.dPageWidthCM = dPageWidth
                    oPDF.dPageHeightCM = dPageHeight
                End If

                oPDF.dPageLeftMargin = gcCCur(gvntGetGeneralProperty(oClientInfo, "PDFMarginLeftCM"))
                oPDF.dPageRightMargin = gcCCur(gvntGetGeneralProperty(oClientInfo, "PDFMarginRightCM"))
                oPDF.dPageTopMargin = gcCCur(gvntGetGeneralProperty(oClientInfo, "PDFMarginTopCM"))
                oPDF.dPageBottomMargin = gcCCur(gvntGetGeneralProperty(oClientInfo, "PDFMarginBottomCM"))

                oPDF.bWriteHTML(Replace(ofsHTML.sString, "€", "&euro;")) 'conversion problem - replace char with entity

                If gbCBool(gvntGetGeneralProperty(oClientInfo, "ProtectedPDF")) = True Then
                    oPDF.bProtect = True
                End If

                ' Asterisks are replaced with underscores only in the PDF save path. The HTML
                ' writer and the DocumentPath column keep the name as given.
                oPDF.bSaveToFile(Replace(sDocPath, "*", "_"))

                oPDF.bClear()
                oPDF = Nothing

            Else
                ' The euro sign is written as an entity here as well, the same as in the PDF
                ' branch of the file path.
                Dim oFile As FileWriter = FileSystem.CreateTextFile(sDocPath, True)
                oFile.Write(Replace(ofsHTML.sString, "€", "&euro;")) 'conversion problem - replace char with entity
                oFile.Close()
            End If

            ' This row has no PrivateDocID, and DocumentPath holds only the file name plus
            ' extension, not the full folder path.
            lRecID = RecordID.glGetNextRecordID(oClientInfo, "tdDocuments")
            sSQL = "INSERT tdDocuments (DocumentID, UserName,CreationDate,DocumentType,DocumentTypeDesc,DocumentDesc,DivisionNR,DocumentPath,DocumentGroup)" & _
                        " VALUES( " & lRecID & "," & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," & gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) & "," & IIf(bAsPDF, "4", "1") & "," & gsStr2Sql(IIf(bAsPDF, "application/pdf", "text/html")) & "," & gsStr2Sql(sDocumentDesc) & ",0," & gsStr2Sql(Replace(sFileName, " ", "") & sExt) & "," & gsStr2Sql(sDocumentGroup) & ")"
            glDBExecute(oClientInfo, sSQL)

        End If


        ' Both branches assign lRecID, so the caller always gets the new tdDocuments ID unless an
        ' earlier step threw.
        Return lRecID

    End Function

    ' --- Convert
    ' Purpose: convert a string and return a double.
    ' Params : string to convert.
    ' Returns: double value converted from string.
    Public Shared Function myVal(ByVal sVal As String) As Double
        ' Val reads only the leading numeric part and always treats a point as the decimal
        ' separator, whatever the culture. For example, "12abc" gives 12, "3,5" gives 3 and ""
        ' gives 0.
        Return Val(sVal)
    End Function

    ''' <summary>
    ''' Repeats the whole sChar l times by concatenation, so ("ab", 3) gives "ababab". An l of 0 or
    ''' less returns "".
    ''' </summary>
    Public Shared Function gsCharToString(ByVal sChar As String, ByVal l As Integer) As String
        Dim temp As String = ""

        For i As Integer = 1 To l
            temp = temp & sChar
        Next

        Return temp
    End Function


    ''----------------------------------------------------------------
    ''Filters the tdActionGroups (need groupID and Desc for combobox)
    ''according to the underlying datasource then delivers a recordset
    ''---------------------------------------------------------------
    Public Shared Function grsGetDataSourceGroupNames(ByVal oClientInfo As ClientInfo, ByVal sReportID As String, _
           Optional ByVal lCurrGroupID As Integer = 0, Optional ByVal sParams As String = "") As Recordset

        Dim rs As Recordset = Nothing
        Dim i As Integer
        Dim l As Integer
        Dim oDefinedViews As Collection
        Dim sSql As String
        Dim oDef As New DataView
        Dim oView As DataViewTable
        Dim oItem As New DataViewField
        Dim oMethods As New DataViewMethods
        Dim oTools As New DataViewTools

        Try
            ' The always-false condition returns an empty recordset with the GroupID and GroupDesc
            ' columns, which serves as a shell that rows are added to.
            sSql = "SELECT GroupID,GroupDesc FROM tdPrintFormsActionGroups WHERE 0=1"

            ' DataSourceType 0, 3 and any unlisted value leave rs as Nothing, which is returned.
            ' Type 1 yields just the "Alle" row with GroupID 0.
            Select Case glGetDBValue(oClientInfo, "DataSourceType", "tdCustomReports", "ReportID=" & sReportID)
                Case 0
                Case 1 '--wfSqlSelect
                    '-- include a dummy/empty item
                    rs = grsGetDBRecordsetDirect(oClientInfo, sSql)
                    rs.AddNew()
                    rs.Fields("GroupID").Value = 0
                    rs.Fields("GroupDesc").Value = gsTranslate(oClientInfo, "Alle")

                    rs.MoveFirst()

                Case 2 '--wfDataView
                    'find out which dataView shall be displayed

                    'Get the ID
                    l = glGetDBValue(oClientInfo, "UserDataViewID", "tdCustomReports", "ReportID=" & sReportID)
                    'Initialize the Dataview
                    oDef.bInit(oClientInfo, l)
                    'Return a list of all tables
                    oDefinedViews = oDef.DataViewTables

                    '-- initialize combo values
                    rs = grsGetDBRecordsetDirect(oClientInfo, sSql)

                    ' i is the 1-based position of each data-view table and is used as its
                    ' GroupID.
                    i = 1

                    ' A nonzero current group is added first, then "Alle" with 0, then the other
                    ' tables, skipping the current one. With tables A, B, C and lCurrGroupID 2 the
                    ' rows are 2, 0, 1 (A), 3 (C). Item is read before the Nothing check below, so
                    ' a missing collection throws here.
                    If lCurrGroupID <> 0 Then
                        rs.AddNew()
                        rs.Fields("GroupID").Value = lCurrGroupID
                        rs.Fields("GroupDesc").Value = CType(oDefinedViews.Item(lCurrGroupID - 1), DataViewTable).sDataViewName
                    End If

                    rs.AddNew()
                    rs.Fields("GroupID").Value = 0
                    rs.Fields("GroupDesc").Value = gsTranslate(oClientInfo, "Alle")

                    If Not oDefinedViews Is Nothing Then
                        If oDefinedViews.Count > 0 Then
                            For Each oView In oDefinedViews
                                If lCurrGroupID <> i Then
                                    rs.AddNew()
                                    rs.Fields("GroupID").Value = i
                                    rs.Fields("GroupDesc").Value = oView.sDataViewName
                                End If
                                i = i + 1
                            Next

                        End If
                    Else
                        ' With no table collection a single placeholder row with GroupID 1 follows
                        ' "Alle".
                        rs.AddNew()
                        rs.Fields("GroupID").Value = 1
                        rs.Fields("GroupDesc").Value = gsTranslate(oClientInfo, "Sorry, there are no fields in current dataview.")
                    End If
                    rs.MoveFirst()

                Case 3
            End Select

            Return rs

        Catch ex As Exception
            ' The error is logged and rs is returned as it stands, which may be Nothing or partly
            ' filled.
            oClientInfo.LogSysEvent("grsGetDataSourceGroupNames:" & vbCrLf & ex.Message)

            Return rs

        End Try

    End Function

    Public Shared Function gsGetMemberDataCodes(ByVal oClientInfo As ClientInfo, _
           Optional ByVal lMemberID As Integer = 0) As String

        Dim rs As Recordset
        Dim sWhere As String
        Dim sCodes As String = ""
        Dim sCode As String
        Dim sSQL As String

        Try
            ' The default lMemberID of 0 selects rows whose MemberID is 0.
            sWhere = " MemberID=" & gsCStr(lMemberID)

            sSQL = "SELECT * FROM tdPrintFormsMemberContent WHERE " & sWhere
            rs = grsGetDBRecordsetDirect(oClientInfo, sSQL)

            While Not rs.EOF
                ' A null ActionText is passed as "". Non-empty results are joined with ";", so "A"
                ' and then "B;C" give "A;B;C".
                sCode = msGetFieldDataCodes(IIf(IsDBNull(rs.Fields("ActionText").Value), "", rs.Fields("ActionText").sValue))
                If sCode <> "" Then
                    sCodes = sCodes & IIf(sCodes <> "", ";", "") & sCode
                End If
                rs.MoveNext()
            End While

            rs.Close()

            gsGetMemberDataCodes = sCodes

        Catch ex As Exception
            ' The error is logged with the function name and then rethrown, so callers still see
            ' the exception.
            oClientInfo.LogSysEvent("Error in gsGetMemberDataCodes:" & vbCrLf & ex.Message)
            Throw ex
        End Try

    End Function


End Class
