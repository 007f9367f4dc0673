Imports System.IO
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.Accounting.Tools
Imports Xunit

' Part 005: the ELSTER declaration and its log, the GDPdU export, chart-of-accounts templates. Keys 5900-5999.
<Collection("Core")>
Public Class AccountingExportTests
    Private ReadOnly moCore As CoreFixture
    Private ReadOnly moCI As ClientInfo

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
        ' xUnit builds a new instance for every test, so each test gets its own login and starts
        ' with an empty error list.
        moCI = goDivisionClient()
    End Sub

    ' The data part opened with the private key of the stand-in certificate (stubs/Elster). By hand, as Mono's
    ' EnvelopedCms.Decrypt opens the user's certificate store: RSA gives the 3DES key, whose IV follows its OID;
    ' the decrypted content is the data as a DER octet string.
    Private Shared Function mabOpenDataPart(ByVal sBase64 As String) As Byte()
        ' Decode only parses the CMS structure. The content stays encrypted until the 3DES step
        ' below.
        Dim abCms() As Byte = Convert.FromBase64String(sBase64)
        Dim oCms As New EnvelopedCms
        oCms.Decode(abCms)
        Dim oKey As New X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Elster2Cry.pfx"), "")
        ' BitConverter.ToString writes each byte as two hex digits and a dash, so the character
        ' index divided by 3 is the byte offset of the pattern. The pattern is 12 bytes long, so
        ' adding 12 points at the first IV byte.
        Dim lIV As Integer = BitConverter.ToString(abCms).IndexOf("06-08-2A-86-48-86-F7-0D-03-07-04-08-") \ 3 + 12
        ' Decrypt with False uses PKCS#1 v1.5 padding. Only the first RecipientInfo is tried.
        Dim oDes As New TripleDESCryptoServiceProvider With {.Key = DirectCast(oKey.PrivateKey, RSACryptoServiceProvider).Decrypt(oCms.RecipientInfos(0).EncryptedKey, False)}
        ' 3DES works on 8-byte blocks, so the IV is the 8 bytes right after the pattern.
        oDes.IV = abCms.Skip(lIV).Take(8).ToArray()
        ' TripleDESCryptoServiceProvider defaults to CBC with PKCS7 padding, which
        ' TransformFinalBlock strips. What remains is the DER octet string.
        Dim abZip() As Byte = oDes.CreateDecryptor().TransformFinalBlock(oCms.ContentInfo.Content, 0, oCms.ContentInfo.Content.Length)
        ' DER length: if the second byte is below &H80 it is the length itself, so tag and length
        ' take 2 bytes. Otherwise its low 7 bits count the length bytes that follow, e.g. &H82
        ' gives a 4-byte header.
        Dim lHead As Integer = If(abZip(1) < &H80, 2, 2 + (abZip(1) And &H7F))
        ' The bytes after the header are gzip data. The decompressed bytes are the data part in
        ' its own encoding, which the caller decodes.
        Using oZip As New Compression.GZipStream(New MemoryStream(abZip, lHead, abZip.Length - lHead), Compression.CompressionMode.Decompress), oText As New MemoryStream
            oZip.CopyTo(oText)
            Return oText.ToArray()
        End Using
    End Function

    ' With the stand-in certificate the program ships (stubs/Elster, placed in ie50/accounting/... by the build).
    <Fact>
    Public Sub ElsterDeclarationIsEncryptedAndLoggedPlain()
        ' Position 5901 goes out under its Elster field Kz81 with 2 decimals. Position 5902 is a
        ' tax position with no Elster field, yet the log check below expects its 234.57 under
        ' Kz83.
        glExec(moCI, "INSERT INTO tdVATDeclarationPos (PosNr, PosDesc, Elster, ElsterDecimals, IsTaxPos) VALUES (5901, 'Umsätze 19%', 'Kz81', 2, 0)")
        glExec(moCI, "INSERT INTO tdVATDeclarationPos (PosNr, PosDesc, Elster, ElsterDecimals, IsTaxPos) VALUES (5902, 'Steuer 19%', '', 2, -1)")
        ' ListMonth 3 is expected back in the log as the two-digit Zeitraum 03.
        glExec(moCI, "INSERT INTO tdVATDeclarationList (ListID, ListYear, ListMonth, ListQuarter) VALUES (5901, 2026, 3, 0)")
        glExec(moCI, "INSERT INTO tdVATDeclarationListPos (ListID, VATPosNr, Amount) VALUES (5901, 5901, 1234.56)")
        glExec(moCI, "INSERT INTO tdVATDeclarationListPos (ListID, VATPosNr, Amount) VALUES (5901, 5902, 234.57)")
        ' The division is 1 with fiscal year 0, matching the division client from
        ' goDivisionClient.
        glExec(moCI, "INSERT INTO tdGeneralProperties (PropertyName, PropertyValue, DivisionNr, FiscalYear) VALUES ('VATDeclaration_VATID', '9198011310010', 1, 0)")
        glExec(moCI, "INSERT INTO tdGeneralProperties (PropertyName, PropertyValue, DivisionNr, FiscalYear) VALUES ('VATDeclaration_City', 'Lübeck', 1, 0)")
        Dim oParams As New DynamicObject
        ' RecordID names the declaration list inserted above.
        oParams.Prop("RecordID") = 5901
        oParams.Prop("Testmerker") = "000000000"
        ' Kz10 is passed as -1 but is expected in the log as 1.
        oParams.Prop("Kz10") = "-1"
        ' The culture is saved here and put back in Finally, so later tests of the collection do
        ' not run in de-DE even if the export throws.
        Dim oCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Dim sXml As String

        ' The program runs in the German culture (web.config), whose number format the declaration rewrites.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            sXml = ElsterTransfer.gsGetExportXML(moCI, oParams)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = oCulture
        End Try

        ' The header is compared as a fixed prefix, so the declaration and namespace must appear
        ' exactly as written.
        Assert.StartsWith("<?xml version=""1.0"" encoding=""ISO-8859-1"" ?><Elster xmlns=""http://www.elster.de/2002/XMLSchema""", sXml)
        ' The data part is written in ISO-8859-1, as the header declares.
        Dim sData As String = sXml.Substring(sXml.IndexOf("<DatenTeil>") + 11)
        Dim sPlain As String = Text.Encoding.GetEncoding("ISO-8859-1").GetString(mabOpenDataPart(sData.Substring(0, sData.IndexOf("</DatenTeil>"))))
        ' ü is one byte in ISO-8859-1, and decoding with another encoding would not give back
        ' Lübeck. This checks the encoding as well as the content.
        Assert.Contains("<Ort>Lübeck</Ort>", sPlain)
        ' The log keeps the declaration unencrypted, so its fields can be checked as text.
        Dim sLog As String = CStr(gvValue(moCI, "SELECT ElsterLog FROM tdVATDeclarationList WHERE ListID=5901"))
        ' Kz81 is expected as 1234.56 with a point, although the export ran under de-DE, which
        ' writes 1234,56.
        For Each sPart As String In {"<Jahr>2026</Jahr>", "<Zeitraum>03</Zeitraum>", "<Steuernummer>9198011310010</Steuernummer>", "<Kz10>1</Kz10>", "<Kz81>1234.56</Kz81>", "<Kz83>234.57</Kz83>"}
            Assert.Contains(sPart, sLog)
        Next
    End Sub

    <Fact>
    Public Sub ElsterReplyIsLogged()
        Dim oReply As New dorrador.Sys.Xml.XmlDocument
        ' The reply's Code, TransferTicket and Text are expected in ErrorCode, Ticket and
        ' ErrorText, and the whole reply in LogText.
        oReply.loadXML("<Reply><Elster><TransferHeader><TransferTicket>T-59</TransferTicket><RC><Rueckgabe><Code>0</Code>" &
                       "<Text>Daten wurden erfolgreich angenommen.</Text></Rueckgabe></RC></TransferHeader></Elster></Reply>")

        ' 5911 serves only as the VATListID the log row is filed under.
        Assert.True(ElsterTransfer.gbWriteElsterLog(moCI, 5911, oReply))

        Dim rs As Recordset = DataParams.grsGetParamRecordset(moCI, "SELECT ErrorCode, Ticket, ErrorText, LogText FROM tdElsterLog WHERE VATListID=5911", PublicEnums.glDataSourceCustomer)
        Assert.Equal("0", rs("ErrorCode").sValue)
        Assert.Equal("T-59", rs("Ticket").sValue)
        Assert.Equal("Daten wurden erfolgreich angenommen.", rs("ErrorText").sValue)
        Assert.Contains("<TransferTicket>T-59</TransferTicket>", rs("LogText").sValue)
    End Sub

    <Fact>
    Public Sub GDPdUExportWritesIndexDataAndDtd()
        ' This makes cash book 5951, named Kasse 5951, on accounts 5951 and 5952. The CSV check
        ' below expects exactly its ID and name.
        gAddCashBook(moCI, 5951, 0)
        ' ExportFileName kassen becomes the URL kassen.csv in the index. CashBookID, named as the
        ' index column, is expected there as VariablePrimaryKey.
        glExec(moCI, "INSERT INTO tdGDPdUExportTable (GDPdUExportTableID, GDPdUExportGroupID, Enabled, ExportName, ExportDesc, DBTableName, DBTableIndexColumn, ExportFileName, SQLFilter) " &
               "VALUES (5951, 59, 1, 'Kassenbuecher', 'Kassenbücher', 'tdCashBooks', 'CashBookID', 'kassen', '5951')")
        ' An empty NameExport keeps the column name. The next row renames CashBookDesc to
        ' Bezeichnung, which the index marks AlphaNumeric.
        glExec(moCI, "INSERT INTO tdGDPdUExportColumn (GDPdUExportColumnID, GDPdUExportTableID, Name, NameExport, Enabled) VALUES (59501, 5951, 'CashBookID', '', 1)")
        glExec(moCI, "INSERT INTO tdGDPdUExportColumn (GDPdUExportColumnID, GDPdUExportTableID, Name, NameExport, Enabled) VALUES (59502, 5951, 'CashBookDesc', 'Bezeichnung', 1)")
        ' Both folders end in a separator because the checks below append file names by plain
        ' concatenation.
        Dim sFolder As String = Path.Combine(moCore.sDataFolder, "gdpdu") & Path.DirectorySeparatorChar
        Dim sDtdFolder As String = Path.Combine(moCore.sDataFolder, "dtd") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sDtdFolder)
        ' The DTD's content does not matter. The export is expected to copy the file into the
        ' export folder, which is checked last.
        File.WriteAllText(sDtdFolder & "gdpdu-01-08-2002.dtd", "<!ELEMENT DataSet ANY>")
        Dim oParam As New GDPdUExport.GDPdUExportParams With {.sPathTEMP = sFolder, .sDTDPath = sDtdFolder, .sDTDPath_HTTP = "http://dtd.invalid/",
            .sExportGroups = "59", .sExportVersion = "1.0", .dtPeriodFromDate = New Date(2026, 1, 1), .dtPeriodToDate = New Date(2026, 12, 31)}

        Assert.True(GDPdUExport.bPrepareFiles(moCI, oParam))

        Dim sIndex As String = File.ReadAllText(sFolder & "index.xml")
        Assert.Contains("<!DOCTYPE DataSet SYSTEM ""gdpdu-01-08-2002.dtd"">", sIndex)
        Assert.Contains("<URL>kassen.csv</URL><Name>Kassenbuecher</Name><Description>Kassenbücher</Description>", sIndex)
        ' Period dates are expected as dd.MM.yyyy.
        Assert.Contains("<Validity><Range><From>01.01.2026</From><To>31.12.2026</To></Range>", sIndex)
        Assert.Contains("<VariablePrimaryKey><Name>CashBookID</Name><Description></Description><Numeric /></VariablePrimaryKey>", sIndex)
        Assert.Contains("<VariableColumn><Name>Bezeichnung</Name><Description></Description><AlphaNumeric /></VariableColumn>", sIndex)
        ' Equal, not Contains: the file must hold exactly this one row, whatever other cash books
        ' the shared database holds. Each value is followed by a semicolon, text sits in double
        ' quotes, and the line ends in CRLF.
        Assert.Equal("5951;""Kasse 5951"";" & vbCrLf, File.ReadAllText(sFolder & "kassen.csv"))
        Assert.True(File.Exists(sFolder & "gdpdu-01-08-2002.dtd"))
    End Sub

    <Fact>
    Public Sub AccountTemplateIsImportedWithItsAccountsAndReports()
        ' oCISystem holds the system data source number, so the template rows go into the ts
        ' tables of the system database, not the customer one.
        Dim oCISystem As Integer = PublicEnums.glDataSourceSystem
        ' Template 59 has cash account 5960 and revenue account 5961 (DATEV 8400). Its balance and
        ' GuV definitions cover them as one-account ranges.
        For Each sSQL As String In {
            "INSERT INTO tsAccountTemplates (TemplateID, TemplateDesc, BalanceDefinition, WinLossDefinition) VALUES (59, 'SKR 59', '<Bilanz Desc=""Bilanz 59""><Pos Nr=""1"" Desc=""Kasse"" Accounts=""5960-5960""/></Bilanz>', '<GuV Desc=""GuV 59""><Pos Nr=""1"" Desc=""Erlöse"" Accounts=""5961-5961""/></GuV>')",
            "INSERT INTO tsAccountTemplateAccounts (TemplateID, AccountNumber, AccountDesc, DatevAccount, DatevAutomatic, AccountType, TaxCode, VATDeclarationPos) VALUES (59, '5960', 'Kasse', '1000', 0, 1, 0, '')",
            "INSERT INTO tsAccountTemplateAccounts (TemplateID, AccountNumber, AccountDesc, DatevAccount, DatevAutomatic, AccountType, TaxCode, VATDeclarationPos) VALUES (59, '5961', 'Erlöse 19%', '8400', -1, 1, 3, '81')",
            "INSERT INTO tsAccountTemplateBookingAccounts (TemplateID, AccountName, AccountNumber) VALUES (59, 'Kasse59', '5960')",
            "INSERT INTO tsAccountTemplateDefaultAccounts (TemplateID, TaxKey, SalesRevenueAccount) VALUES (59, 59, '5961')",
            "INSERT INTO tsAccountTemplateTaxAccounts (TemplateID, TaxKey, SalesTax, TaxAccount, AccountTemplate) VALUES (59, 59, -1, '5961', 'U19')"}
            DataParams.glParamExecute(moCI, sSQL, oCISystem)
        Next

        ' After the import, the template's account numbers are expected to be resolved to the
        ' AccountIDs of the new tdImpersonalAccounts rows, which is why the checks below compare
        ' with lRevenueID.
        Assert.True(AccountTemplates.gbImportAccountTemplate(moCI, 59, False))
        Assert.True(AccountTemplates.gbImportTemplateReports(moCI, 59))

        Dim lRevenueID As Integer = CInt(gvValue(moCI, "SELECT AccountID FROM tdImpersonalAccounts WHERE AccountNumber='5961'"))
        Assert.Equal("8400", CStr(gvValue(moCI, "SELECT DatevAccount FROM tdImpersonalAccounts WHERE AccountID=@p0", lRevenueID)))
        ' The booking account is expected under division 1, while the default accounts further
        ' down are expected under division 0.
        Assert.NotNull(gvValue(moCI, "SELECT ImpersonalAccountID FROM tdBookingAccounts WHERE AccountName='Kasse59' AND DivisionNr=1"))
        Assert.Equal(lRevenueID, CInt(gvValue(moCI, "SELECT SalesRevenueAccount FROM tdBookingDefaultAccounts WHERE DivisionNr=0 AND TaxKey=59")))
        Assert.Equal(lRevenueID, CInt(gvValue(moCI, "SELECT TaxAccount FROM tdTaxAccounts WHERE SalesTax=-1 AND TaxKey=59")))
        ' The import is also expected to record 59 as the current template.
        Assert.Equal(59, AccountTemplates.glGetCurrentAccountTemplate(moCI))
        ' The GuV definition becomes a tdBalances row named by its Desc, and the position keeps
        ' its Accounts range as text.
        Assert.Equal("5961-5961", CStr(gvValue(moCI, "SELECT Accounts FROM tdBalancePositions p INNER JOIN tdBalances b ON p.BalanceID=b.BalanceID WHERE b.BalanceDesc='GuV 59'")))
    End Sub

    <Fact>
    Public Sub OnlyUnusedAccountsAreDeleted()
        ' Account 5970 is a plain account that nothing refers to.
        gAddAccount(moCI, 5970)
        ' 5975 is the AccountID of the cash book, which keeps it from deletion. Contra account
        ' 5976 is made too but is not checked.
        gAddCashBook(moCI, 5975, 0)

        Assert.True(AccountTemplates.gbDeleteUnusedAccounts(moCI))

        Assert.Null(gvValue(moCI, "SELECT AccountID FROM tdImpersonalAccounts WHERE AccountID=5970"))
        Assert.NotNull(gvValue(moCI, "SELECT AccountID FROM tdImpersonalAccounts WHERE AccountID=5975"))
    End Sub
End Class
