' Writes print output for server printing to a folder or, in "web" mode, stores it as a database
' document registered in tsServerPrintWeb, and also writes generic temp files and sends order
' documents by mail. gsCreateServerPrintFile produces the HTML or PDF print file, and
' gsCreateServerPrintInfoFile writes a companion XML file with the same base name carrying printer
' path and parameters. The two choose web mode differently: the first from its sPath argument, the
' second from the "ServerPrintPath" general property, so both must agree. glSendOrderMail resolves
' a recipient from order data, fetches the order HTML and saves a mail either with that HTML as
' body or with a written file recorded in tdDocuments.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.MathFunctions
Imports System.IO
Imports dorrador.Sys.FileObjects.FileSystem
Imports dorrador.Sys.FileObjects.FileWriter

Partial Public Class ToolFunctions

#Region "Constants"
	Private Const csDefRow As String = "1"
	Private Const csDefCol As String = "1"
	Private Const csDefContent As String = ""
	Private Const csDefActionID As Integer = 0
	Private Const csDefActionText As String = ""
	''' <summary>
	''' Default print-mode parameters as semicolon-terminated Key:value pairs; a key with nothing
	''' after its colon carries no value.
	''' </summary>
	Private Const csDefParamsPrintMode As String = "ColWidth:100;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;"

	''' <summary>
	''' Standard form parameters in the same Key:value; format as the print-mode defaults.
	''' </summary>
	Private Const csStdFormParams As String = "AutoPB:-1;DefaultFontHeight:9;PosDocHeight:;PBFactor:1;FontFamily:;Debug:0;DocID:;DocWidth:;DocPrint:0;"
#End Region

	''' <summary>
	''' Diese für das ServerPrint benötigt
	'''  Die Datei wird unter ClientInfo.sAppPath/CustomUpload/&lt;database&gt;/ServerPrint/ abgelegt
	''' </summary>
	Public Shared Function gsCreateServerPrintFile(oClientInfo As Sys.Data.ClientInfo, sContent As Sys.Tools.FastString, Optional sName As String = "ServerPrintX.htm", Optional sPath As String = "", Optional bAppendTimeStamp As Boolean = True, Optional bASPDF As Boolean = False, Optional dPDFPageHeightCm As Decimal = 0D, Optional dPDFPageWidthCm As Decimal = 0D) As String

		' In web mode this holds the document ID returned by glString2Document, not a count.
		Dim lCount As Integer
		Dim lFileID As Integer
		Dim sCount As String
		Dim oFSO As Sys.FileObjects.FileSystem
		Dim oFWrite As Sys.FileObjects.FileWriter
		Dim bWebServerPrint As Boolean = False
		' "web" is a marker, not a folder; the comparison is case-insensitive, so "Web" or "WEB"
		' also select database storage.
		If Sys.Tools.StringFunctions.LCase(sPath) = "web" Then bWebServerPrint = True

		oFSO = New Sys.FileObjects.FileSystem
		' With no path, the default ServerPrint folder is used and folder-creation errors are
		' ignored; with an explicit path, failure is logged and "" is returned, which callers must
		' treat as failure.
		If sPath = "" Then
			sPath = oClientInfo.sAppPath & "/CustomUpload/" & oClientInfo.oClientProperties.sCurrentDatabase & "/ServerPrint"
			Try
				Sys.FileObjects.FileSystem.CreateFolder(sPath)
			Catch ex As Exception

			End Try
		ElseIf bWebServerPrint = False Then
			If Not FolderExists(sPath) Then
				Try
					Sys.FileObjects.FileSystem.CreateFolder(sPath)
				Catch ex As Exception
					oClientInfo.LogSysEvent("file create in gsCreateServerPrintFile:" & Sys.Tools.StringFunctions.vbCrLf() & ex.Message)
					Return ""
				End Try

			End If
		End If

		' The tick count replaces "X" in the name, e.g. "ServerPrintX.htm" with ticks
		' 638000000000000000 becomes "ServerPrint638000000000000000.htm"; with bAppendTimeStamp
		' False the name is used unchanged.
		If bAppendTimeStamp = True Then
			sCount = Sys.Tools.DataTypeFunctions.gsCStr(Date.Now.Ticks)
			sName = Replace(sName, "X", sCount)
		End If
		If bWebServerPrint Then
			'Serverprint-Dokument erzeugen und anschliessend beim senden des ServerprintCalls senden (nicht hier)
			If bASPDF Then sName = Replace(sName, ".htm", ".pdf", False)
			lCount = glString2Document(oClientInfo, sContent, True, sName, sName, "", "", "", bASPDF, 21, 29)
			' Flags the new document as a system document; the ID from the previous step selects
			' the row.
			Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdDocuments", "SystemDoc=1", "DocumentID=" & lCount)
			' Registers the stored document under a fresh FileID so it can be found by file name;
			' the name is escaped with gsStr2Sql.
			lFileID = RecordID.glGetNextRecordID(oClientInfo, "tsServerPrintWeb")
			Dim sSQL As String = "INSERT INTO tsServerPrintWeb(FileID,FileName,DocumentID) VALUES(" & lFileID & ", " & DataTools.gsStr2Sql(sName) & ", " & lCount & ")"
			Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQL)
			' In web mode only the file name is returned, not a path.
			Return sName
		Else
			' Joined with "/" regardless of how sPath was given.
			sPath = sPath & "/" & sName
			If Not bASPDF Then
				oFWrite = Sys.FileObjects.FileSystem.CreateTextFile(sPath, True)
				oFWrite.Write(sContent.sString)
				oFWrite.Close()
				oFWrite = Nothing
			Else

				' Any failure while building or saving the PDF is logged and yields "" instead of
				' a path.
				Try
					Dim oPDF As New Sys.Print.PdfDocument.PDFDocument
					If Sys.Tools.DataTypeFunctions.gbCBool(Sys.Main.GeneralProperties.gvntGetGeneralProperty(oClientInfo, "EmbedFontsInPDF")) = True Then
						oPDF.gbEmbedSystemFonts(oClientInfo)
					End If
					' A custom page size needs both dimensions; if either is 0, e.g. height 21 and
					' width 0, A4 portrait is used.
					If dPDFPageHeightCm = 0 Or dPDFPageWidthCm = 0 Then
						oPDF.PageFormat = Sys.Print.PdfDocument.PDFDocument.wfEnumPageFormats.A4_Portrait
					Else
						oPDF.dPageWidthCM = dPDFPageWidthCm	' 29.7
						oPDF.dPageHeightCM = dPDFPageHeightCm	' 21
					End If

					'get the page-margins from system-settings
					oPDF.dPageLeftMargin = Sys.Tools.DataTypeFunctions.gcCCur(Sys.Main.GeneralProperties.gvntGetGeneralProperty(oClientInfo, "PDFMarginLeftCM"))
					' Margins come from general properties, converted with gcCCur; the left margin
					' is read the same way just above.
					oPDF.dPageRightMargin = Sys.Tools.DataTypeFunctions.gcCCur(Sys.Main.GeneralProperties.gvntGetGeneralProperty(oClientInfo, "PDFMarginRightCM"))
					oPDF.dPageTopMargin = Sys.Tools.DataTypeFunctions.gcCCur(Sys.Main.GeneralProperties.gvntGetGeneralProperty(oClientInfo, "PDFMarginTopCM"))
					oPDF.dPageBottomMargin = Sys.Tools.DataTypeFunctions.gcCCur(Sys.Main.GeneralProperties.gvntGetGeneralProperty(oClientInfo, "PDFMarginBottomCM"))

					' Page size and margins are all assigned before the HTML content is written.
					oPDF.bWriteHTML(sContent.sString)
					' The "ProtectedPDF" general property decides whether bProtect is set before
					' saving.
					If Sys.Tools.DataTypeFunctions.gbCBool(Sys.Main.GeneralProperties.gvntGetGeneralProperty(oClientInfo, "ProtectedPDF")) = True Then
						oPDF.bProtect = True
					End If
					' The PDF is saved with ".pdf" in place of ".htm", e.g.
					' ".../ServerPrint123.htm" becomes ".../ServerPrint123.pdf", while sPath
					' itself and the value returned below keep ".htm".
					oPDF.bSaveToFile(Replace(sPath, ".htm", ".pdf", False))
					oPDF = Nothing
				Catch ex As Exception
					oClientInfo.LogSysEvent("pdf create in gsCreateServerPrintFile:" & Sys.Tools.StringFunctions.vbCrLf() & ex.Message)
					Return ""
				End Try
			End If
		End If
		Return sPath
	End Function



	''' <summary>
	''' Erzeugen einer Info-Datei zum Serverprint mit Drucker- und Papier-Einstellungen
	''' </summary>
	Public Shared Function gsCreateServerPrintInfoFile(oClientInfo As Sys.Data.ClientInfo, sServerPrintFilePath As String,
		Optional ByVal sPrinterPath As String = "", Optional ByVal sParamsXML As String = "") As String

		Dim oFSO As Sys.FileObjects.FileSystem
		Dim oFWrite As Sys.FileObjects.FileWriter
		Dim sName As String
		Dim bWebServerPrint As Boolean = False
		Dim sContent As String = ""
		oFSO = New Sys.FileObjects.FileSystem

		' Web mode here follows the "ServerPrintPath" general property, not the folder of
		' sServerPrintFilePath.
		Dim sWebPath As String = Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "ServerPrintPath")
		If Sys.Tools.StringFunctions.LCase(sWebPath) = "web" Then bWebServerPrint = True

		' The printer path is XML-encoded, but sParamsXML is inserted as given, so it must already
		' be well-formed XML.
		sContent &= "<ServerPrint>"
		sContent &= "<PrinterPath>" + Sys.Xml.XmlFunctions.gsXMLEncode(sPrinterPath) + "</PrinterPath>"
		sContent &= "<Params>" + sParamsXML + "</Params>"
		sContent &= "</ServerPrint>"

		' The file name's extension is replaced by ".xml", or ".xml" is added if it has none,
		' e.g. "C:/Print/ServerPrint123.htm" gives "C:/Print/ServerPrint123.xml".
		sName = Path.ChangeExtension(sServerPrintFilePath, ".xml")
		' Stores and registers the XML exactly like the web branch of gsCreateServerPrintFile; the
		' returned name is then only a file name.
		If bWebServerPrint Then
			Dim lDocID As Integer = glString2Document(oClientInfo, sContent, True, sName, sName, "", "", "", False, 21, 29)
			Dim lFileID As Integer
			Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdDocuments", "SystemDoc=1", "DocumentID=" & lDocID)
			lFileID = RecordID.glGetNextRecordID(oClientInfo, "tsServerPrintWeb")
			Dim sSQL As String = "INSERT INTO tsServerPrintWeb(FileID,FileName,DocumentID) VALUES(" & lFileID & ", " & DataTools.gsStr2Sql(sName) & ", " & lDocID & ")"
			Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQL)
			Return sName
		Else
			' Writes the XML next to the print file, using the full path derived above.
			oFWrite = Sys.FileObjects.FileSystem.CreateTextFile(sName, True)
			oFWrite.Write(sContent)
			oFWrite.Close()
			oFWrite = Nothing
			Return sName
		End If
	End Function


	''' <summary>
	''' Each value has two names, so Sales equals ofrmSalesOrders4, Purchase equals ofrmPurchase4
	''' and so on; Select Case on the value treats both names alike.
	''' </summary>
	Public Enum wfEnumOrderType
		ofrmSalesOrders4 = 1
		ofrmPurchase4 = 2
		oReports = 3
		ofrmReminder = 4
		Sales = 1
		Purchase = 2
		Report = 3
		Reminder = 4
	End Enum

	Public Shared Function gsCreateFile(oClientInfo As Sys.Data.ClientInfo, sContent As Sys.Tools.FastString, Optional sName As String = "Temp.htm", Optional sPath As String = "", Optional bAppendTimeStamp As Boolean = True) As String
		Dim oFWrite As Sys.FileObjects.FileWriter
		Dim oFSO As New Sys.FileObjects.FileSystem
		If sPath = "" Then
			' The function name serves as the result variable; this folder is not created here, so
			' it must already exist.
			gsCreateFile = oClientInfo.sAppPath & "/CustomUpload/" & oClientInfo.oClientProperties.sCurrentDatabase
		Else
			gsCreateFile = sPath
		End If
		' Ticks are appended after the extension, e.g. "Temp.htm" becomes
		' "Temp.htm638000000000000000".
		If bAppendTimeStamp = True Then sName = sName & Date.Now.Ticks

		gsCreateFile = gsCreateFile & "/" & sName
		oFWrite = Sys.FileObjects.FileSystem.CreateTextFile(gsCreateFile, True)
		oFWrite.Write(sContent.sString)
		oFWrite.Close()
		oFWrite = Nothing
	End Function


	Public Shared Function glSendOrderMail(oClientInfo As Sys.Data.ClientInfo, lOrderID As Integer, lFormID As Integer, lOrderType As wfEnumOrderType,
		Optional bAsHTML As Boolean = True,
		Optional sSubject As String = "", Optional sEMailFrom As String = "", Optional sEMailTo As String = "", Optional sNonHTMLBody As String = "") As Integer

		Dim lAddressID As Integer
		Dim lContactID As Integer
		Dim lOrderNumberID As Integer
		Dim lMailID As Integer
		Dim sTypeID As String
		Dim os As New Sys.Tools.FastString()
		Dim sOrderTypeFuncTemp As String
		Dim sOrderType As String = ""
		Dim sOrderNumber As String = ""
		Dim sFile As String
		sOrderTypeFuncTemp = ""
		Dim lProspectID As Integer
		Dim lCustomerID As Integer
		Dim lSupplierID As Integer
		Dim lMailTypeID As Integer
		Dim oFile As Sys.FileObjects.FileSystem
		Dim oFWrite As Sys.FileObjects.FileWriter
		Dim sSQL As String
		Dim sTitle As String
		Dim lDocID As Integer
		Dim lFileID As Integer
		Dim lSaveMailID As Integer
		' Maps the order type to the string used below and by gfsGetOrderHTML; a report with no
		' recipient ends at once and returns 0.
		Select Case lOrderType
			Case wfEnumOrderType.ofrmPurchase4
				sOrderTypeFuncTemp = "Purchase"
			Case wfEnumOrderType.ofrmSalesOrders4
				sOrderTypeFuncTemp = "Sales"
			Case wfEnumOrderType.oReports
				sOrderTypeFuncTemp = "Report"
				If sEMailTo = "" Then Return 0
			Case wfEnumOrderType.ofrmReminder
				sOrderTypeFuncTemp = "Reminder"
		End Select
		Select Case sOrderTypeFuncTemp
			Case "Sales", "SalesOrders"
				sOrderTypeFuncTemp = "Sales"
				' Recipient lookup order: order contact's email, else the customer address's
				' email; if still empty, the prospect address's email is tried next.
				If sEMailTo = "" Then ' email contact
					sOrderNumber = ""
					lContactID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "ContactID", "tdSalesOrders", "OrderID=" & lOrderID)
					If lContactID > 0 Then
						sEMailTo = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "Email", "tdContacts", "ContactID=" & lContactID)
					Else
						lCustomerID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdSalesOrders", "OrderID=" & lOrderID)
						lAddressID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" & lCustomerID)
						' get the email 
						sEMailTo = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "Email", "tdAddresses", "AddressID=" & lAddressID)
					End If
					' Also reached when a contact exists but has no email, so the prospect address
					' serves as last fallback.
					If sEMailTo = "" Then
						lProspectID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "ProspectID", "tdSalesOrders", "OrderID=" & lOrderID)
						lAddressID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdProspects", "ProspectID=" & lProspectID)
						' get the email 
						sEMailTo = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "Email", "tdAddresses", "AddressID=" & lAddressID)
					End If
				End If
				' The order number is read whether or not a recipient was given; it names the
				' written file in the non-HTML branch.
				sOrderNumber = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "Ordernumber", "tdSalesOrders", "OrderID=" & lOrderID)
				If sNonHTMLBody = "" Then sNonHTMLBody = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Sehr geehrter Kunde, Ihnen wurde ein Beleg als E-Mail-Anhang gesendet.Öffnen Sie den Anhang mit Ihrem Browser. (empf. MS-Internet-Explorer ab Version 5.0)." & Sys.Tools.StringFunctions.vbCrLf & "Sollte Ihr Browser einige Zeichen nicht korrekt darstellen, wählen Sie bitte unter Ansicht/Codierung -Unicode- aus.")
				' lAddressID is reset to the order's own address, which is the one sent with the
				' recipient.
				lAddressID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdSalesOrders", "OrderID=" & lOrderID)
			Case "Purchase", "PurchaseOrders"
				sOrderTypeFuncTemp = "Purchase"
				If sEMailTo = "" Then
					'set the contactID
					lContactID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "ContactID", "tdPurchaseOrders", "OrderID=" & lOrderID)
					If lContactID > 0 Then
						sEMailTo = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "Email", "tdContacts", "ContactID=" & lContactID)
					Else
						' set the addresses
						lSupplierID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "SupplierID", "tdPurchaseOrders", "OrderID=" & lOrderID)
						lAddressID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdSuppliers", "SupplierID=" & lSupplierID)
						sEMailTo = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "Email", "tdAddresses", "AddressID=" & lAddressID)
					End If
				End If
				sOrderNumber = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "Ordernumber", "tdPurchaseOrders", "OrderID=" & lOrderID)
				' get the text
				If sNonHTMLBody = "" Then sNonHTMLBody = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Sehr geehrter Kunde, Ihnen wurde ein Beleg als E-Mail-Anhang gesendet.Öffnen Sie den Anhang mit Ihrem Browser. (empf. MS-Internet-Explorer ab Version 5.0)." & Sys.Tools.StringFunctions.vbCrLf & "Sollte Ihr Browser einige Zeichen nicht korrekt darstellen, wählen Sie bitte unter Ansicht/Codierung -Unicode- aus.")
				lAddressID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdPurchaseOrders", "OrderID=" & lOrderID)
			' For reminders lOrderID is a ReminderID; sOrderNumber stays empty, so the non-HTML
			' branch writes "Order.htm", and no default body text is set.
			Case "Reminder"
				' if no email address is submitted, take the customers standard email address 
				If sEMailTo = "" Then
					lCustomerID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdReminderResults", "ReminderID=" & lOrderID)
					lAddressID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" & lCustomerID)
					sEMailTo = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "Email", "tdAddresses", "AddressID=" & lAddressID)
				End If
		End Select
		' request the HTML-code for the keyorder
		os = DataFunctions.gfsGetOrderHTML(oClientInfo, lOrderID, lFormID, sOrderTypeFuncTemp, False, 100, 0, 0, 0, 0)
		' Without a sender, the current user's email is looked up in tsUsers by initials, with a
		' fixed fallback value.
		If sEMailFrom = "" Then
			sEMailFrom = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "UserEmail", "tsUsers", "Userinitials=" & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), "order@company.example", 3)
		End If

		If bAsHTML = True Then
			' request the SentMailMsgID of "Email-Contact" 
			lMailTypeID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "TypeID", "tdSalesContactTypes", "TypeDesc LIKE '%Email%'", 1)
			' Recipient is passed as "<email>$,$<addressID>", and the euro sign in the order HTML
			' is replaced by the HTML entity; the result is lMailID after this call, 0 unless
			' positive.
			BusinessTasks.Base.MailTools.MailTools.gbSaveMail(oClientInfo, lMailID, lSaveMailID,
					 sEMailFrom, sEMailTo & "$,$" & lAddressID, "",
					 "", sSubject, Replace(os.sString, "€", "&euro;"),
					 0, True, Sys.Main.Dictionary.gsTranslate(oClientInfo, "Beleg gesendet"),
					 Sys.Tools.DataTypeFunctions.gsCStr(lMailTypeID),
					 sSubject, "Offen")
			If lMailID > 0 Then Return lMailID
			Return 0
		Else
			oFile = New Sys.FileObjects.FileSystem
			' Joined with backslashes; spaces are removed from the order number, e.g. "AB 1001"
			' gives "AB1001.htm".
			sFile = oClientInfo.sDocPath & "\" & oClientInfo.oClientProperties.sCurrentDatabase
			If sOrderNumber <> "" Then
				sFile = sFile & "\" & Replace(sOrderNumber, " ", "") & ".htm"
			Else
				sFile = sFile & "\Order.htm"
			End If
			oFWrite = Sys.FileObjects.FileSystem.CreateTextFile(sFile, True)
			oFWrite.Write(Replace(os.sString, "€", "&euro;"))
			oFWrite.Close()

			' get the Email-Contact
			lMailTypeID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "TOP 1 TypeID", "tdSalesContactTypes", "TypeDesc LIKE '%Email%'", 1)
			lDocID = RecordID.glGetNextRecordID(oClientInfo, "tdDocuments")
			' The document row stores only the file name in DocumentPath, with the booking date as
			' CreationDate and the same space-free name as the file written above.
			sSQL = "INSERT tdDocuments (DocumentID, UserName,CreationDate,DocumentType,DocumentDesc,DivisionNR,DocumentPath) VALUES( " &
				lDocID & "," & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) &
				"," & Sys.Data.DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) & ",1,'Order',0," &
				Sys.Data.DataTools.gsStr2Sql(If(sOrderNumber <> "", Replace(sOrderNumber, " ", ""), "Order") & ".htm") & ")"
			Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSQL)
			' Here the body is the plain text from sNonHTMLBody and the document ID is passed as a
			' string so the mail refers to the written order file.
			BusinessTasks.Base.MailTools.MailTools.gbSaveMail(oClientInfo, lMailID, lSaveMailID,
					 sEMailFrom, sEMailTo & "$,$" & lAddressID, "",
					 "", sSubject, sNonHTMLBody,
					 0, True, Sys.Main.Dictionary.gsTranslate(oClientInfo, "Beleg gesendet"),
					 Sys.Tools.DataTypeFunctions.gsCStr(lMailTypeID),
					 sSubject, "Offen", Sys.Tools.DataTypeFunctions.gsCStr(lDocID))
			' Same return rule as the HTML branch: lMailID when positive, otherwise 0.
			If lMailID > 0 Then Return lMailID
			Return 0
		End If
	End Function


End Class ' ToolFunctions
