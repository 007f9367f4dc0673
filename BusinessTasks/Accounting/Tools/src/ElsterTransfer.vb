' Builds the XML transfer document for one VAT declaration list, and logs the response document
' that comes back for it. gsGetExportXML reads the list row and fills the shared property object
' oParams with division, period, year and version. It then loads the recipient certificate and
' builds the TransferHeader and DatenTeil through a chain of private builders that append to one
' FastString. Each builder returns False on failure, which stops the chain and leaves the message
' in oclientinfo.oErrors. The certificate must be loaded first, because encryption reads it from
' oParams. gbWriteElsterLog separately parses a response document and writes its ticket, return
' code and full text to tdElsterLog.
Option Strict On
Option Explicit On

Imports SysData = dorrador.Sys.Data.DataMethods
Imports SysData1 = dorrador.Sys.Data.PublicEnums
Imports SysData2 = dorrador.Sys.Data
Imports SysDicts = dorrador.Sys.Main.Dictionary
Imports SysTools = dorrador.Sys.Tools.DataTypeFunctions
Imports SysTools2 = dorrador.Sys.Tools.DynamicObject
Imports SysXml = dorrador.Sys.Xml.XmlFunctions
Imports SysXml2 = dorrador.Sys.Xml.XmlDocument
Imports SysXml3 = dorrador.Sys.Xml.XmlNode
Imports SysUser = dorrador.Sys.Main.User

Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Pkcs
Imports System.IO.Compression
Imports System.IO


''' <summary>
''' All members are Shared and the class has no fields, so state passes between the methods only
''' through the oParams property object.
''' </summary>
Public Class ElsterTransfer

    ''' <summary>
    ''' Returns the finished XML, or an empty string when the certificate step or a builder fails,
    ''' with the details in oclientinfo.oErrors. oParams must carry RecordID, Testmerker and the Kz
    ''' flags on entry; this method adds the remaining properties before any builder runs.
    ''' </summary>
    Public Shared Function gsGetExportXML(ByVal oclientinfo As SysData2.ClientInfo, _
                                                ByVal oParams As SysTools2) As String

        Dim lDivisionMode As Integer
        Dim lDivision As Integer
        Dim lListID As Integer
        Dim oReturn As New dorrador.Sys.Tools.FastString
        Dim oRead As Sys.Data.Recordset
        Dim sStringNoEncoding As String
        Dim sStringEncoding As String
        Dim sHeader As String = ""

        Try
            ' Both the transfer header and the Kz09 text read HerstellerID from oParams, so it is
            ' set before either builder runs.
            oParams.Prop("HerstellerID") = "YOUR_HERSTELLER_ID"

            lDivisionMode = Sys.Main.GeneralProperties.glGetGeneralProperty(oclientinfo, "VATDeclaration_AllDivisions")

            ' When the VATDeclaration_AllDivisions property is -1, Division is stored as 0;
            ' otherwise the client's current division is used. Every later general-property lookup
            ' passes this Division value.
            If lDivisionMode = -1 Then
                oParams.Prop("Division") = 0
            Else
                oParams.Prop("Division") = oclientinfo.oClientProperties.lDivisionNr
            End If

            lListID = oParams.lProp("RecordID")

            ' With no matching list row, Version stays empty and Year, Month and Period are never
            ' set in oParams.
            oRead = SysData.grsGetDBRecordset(oclientinfo, "*", "tdVATDeclarationList", _
                                                "ListID=" & lListID, "", "", SysData1.wfEnumDataSources.ListOfValues)

            If Not oRead.EOF Then
                ' A monthly list yields a two-digit period: ListMonth 3 gives Right("03", 2) =
                ' "03" and ListMonth 11 gives Right("011", 2) = "11". sHeader is the year followed
                ' by that period.
                If oRead.Fields("ListMonth").lValue <> 0 Then
                    sHeader = oRead.Fields("ListYear").sValue & Right("0" & oRead.Fields("ListMonth").sValue, 2)
                    oParams.Prop("Month") = oRead.Fields("ListMonth").sValue
                    oParams.Prop("Period") = Right("0" & oRead.Fields("ListMonth").sValue, 2)
                Else
                    'ERSTER QUARTAL -> 41 DANACH 42 43 44
                    sHeader = oRead.Fields("ListYear").sValue & Right("4" & oRead.Fields("ListQuarter").sValue, 2)
                    ' A quarterly list has ListMonth 0, so Month receives that zero value. The
                    ' period puts 4 in front of the quarter, so quarter 2 gives Right("42", 2) =
                    ' "42".
                    oParams.Prop("Month") = oRead.Fields("ListMonth").sValue
                    oParams.Prop("Period") = Right("4" & oRead.Fields("ListQuarter").sValue, 2)
                End If
                oParams.Prop("Year") = oRead.Fields("ListYear").sValue
            End If

            ' Version is the year followed by the period; mbAddNutzdaten keeps only its first four
            ' characters.
            oParams.Prop("Version") = sHeader

            ' The certificate must be in oParams before the header is built, because the header
            ' already encrypts the data supplier text.
            If Not mbGetCertificate(oclientinfo, oParams) Then
                Return ""
            End If

            ' The declared ISO-8859-1 encoding matches the byte encoding that mbEncryptData uses
            ' for the encrypted parts.
            oReturn.bAppend("<?xml version=""1.0"" encoding=""ISO-8859-1"" ?>")
            oReturn.bAppend("<Elster xmlns=""http://www.elster.de/2002/XMLSchema"" xmlns:xsl=""http://www.w3.org/2001/XMLSchema-instance"">")

            If Not mbAddTransferHeader(oclientinfo, oReturn, oParams) Then
                Return ""
            End If

            If Not mbAddDatenTeil(oclientinfo, oReturn, oParams) Then
                Return ""
            End If

            oReturn.bAppend("</Elster>")

            sStringEncoding = oReturn.sString

            ' The header was written before the body, so it holds a placeholder. mbAddDatenTeil
            ' has since stored the body length in oParams, and only the first occurrence of the
            ' placeholder is replaced.
            sStringEncoding = Replace(sStringEncoding, "$DatenGroesse$", oParams.sProp("DatenGroesse"), 1, , CompareMethod.Binary)

            'DEBUG
            If oParams.sProp("Testmerker") = "000000000" Then
                ' For this Testmerker value the document is built a second time with ShowUnencoded
                ' set, so both builders skip encryption. The flag stays True in oParams
                ' afterwards.
                oParams.Prop("ShowUnencoded") = True
                ' A fresh FastString keeps this plain build apart from the encrypted text already
                ' copied into sStringEncoding.
                oReturn = New dorrador.Sys.Tools.FastString
                oReturn.bAppend("<?xml version=""1.0"" encoding=""ISO-8859-1"" ?>")
                oReturn.bAppend("<Elster xmlns=""http://www.elster.de/2002/XMLSchema"" xmlns:xsl=""http://www.w3.org/2001/XMLSchema-instance"">")

                If Not mbAddTransferHeader(oclientinfo, oReturn, oParams) Then
                    Return ""
                End If

                If Not mbAddDatenTeil(oclientinfo, oReturn, oParams) Then
                    Return ""
                End If

                oReturn.bAppend("</Elster>")

                sStringNoEncoding = oReturn.sString

                ' DatenGroesse now holds the length of the plain Nutzdatenblock, because the
                ' second mbAddDatenTeil call overwrote it.
                sStringNoEncoding = Replace(sStringNoEncoding, "$DatenGroesse$", oParams.sProp("DatenGroesse"), 1, , CompareMethod.Binary)
                sStringNoEncoding = sStringNoEncoding & vbNewLine & vbNewLine & vbNewLine & sStringEncoding

                ' The plain and the encrypted documents, separated by blank lines, are stored in
                ' the list's ElsterLog memo. The caller still receives only the encrypted
                ' document.
                Sys.Data.DataMethods2.gbUpdateMemo(oclientinfo, "tdVATDeclarationList", "ElsterLog", sStringNoEncoding, "ListID=" & lListID)
            End If


            Return sStringEncoding

        Catch ex As Exception
            ' On an exception the caller receives the accumulated error text plus the exception
            ' message instead of XML.
            Return oclientinfo.oErrors.sErrText & vbNewLine & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Writes the TransferHeader with fixed procedure, data type and operation values. The user
    ''' description becomes DatenLieferant and is encrypted unless ShowUnencoded is set. Returns
    ''' False only when that encryption fails.
    ''' </summary>
    Private Shared Function mbAddTransferHeader(ByVal oclientinfo As SysData2.ClientInfo, _
                                                    ByVal oReturn As Sys.Tools.FastString, _
                                                    ByVal oParams As SysTools2) As Boolean

        Dim bShowUnencoded As Boolean = oParams.bProp("ShowUnencoded")
        Dim sCryptoText As String

        oReturn.bAppend("<TransferHeader version=""8"">")
        mbAddNode(oReturn, "Verfahren", "ElsterAnmeldung")
        mbAddNode(oReturn, "DatenArt", "UStVA")
        mbAddNode(oReturn, "Vorgang", "send-NoSig")
        mbAddNode(oReturn, "Testmerker", oParams.sProp("Testmerker"))
        mbAddNode(oReturn, "HerstellerID", oParams.sProp("HerstellerID"))

        sCryptoText = SysUser.gsGetUserDesc(oclientinfo)
        If bShowUnencoded = False Then
            If mbEncryptData(oclientinfo, oParams, sCryptoText, False) = False Then
                Return False
            End If
        End If
        mbAddNode(oReturn, "DatenLieferant", sCryptoText)

        oReturn.bAppend("<Datei>")
        mbAddNode(oReturn, "Verschluesselung", "PKCS#7v1.5")
        mbAddNode(oReturn, "Kompression", "GZIP")
        ' This placeholder is replaced by gsGetExportXML once the body length is known.
        mbAddNode(oReturn, "DatenGroesse", "$DatenGroesse$")
        mbAddNode(oReturn, "TransportSchluessel", "")
        oReturn.bAppend("</Datei>")

        oReturn.bAppend("</TransferHeader>")

        Return True

    End Function

    ''' <summary>
    ''' Builds the Nutzdatenblock in a separate buffer so it can be encrypted as one unit before it
    ''' is appended inside DatenTeil.
    ''' </summary>
    Private Shared Function mbAddDatenTeil(ByVal oclientinfo As SysData2.ClientInfo, _
                                                ByVal oReturn As Sys.Tools.FastString, _
                                                ByVal oParams As SysTools2) As Boolean

        Dim oTemplate As New Sys.Tools.FastString
        Dim bShowUnencoded As Boolean = oParams.bProp("ShowUnencoded")

        oReturn.bAppend("<DatenTeil>")

        If mbAddNutzdatenblock(oclientinfo, oTemplate, oParams) = False Then
            Return False
        Else
            Dim sCryptoText As String = oTemplate.sString

            If bShowUnencoded = False Then
                If mbEncryptData(oclientinfo, oParams, sCryptoText, True) = False Then
                    Return False
                End If
            End If

            ' DatenGroesse is the character length of the appended text: Base64 text when
            ' encrypted, plain XML otherwise.
            oParams.Prop("DatenGroesse") = sCryptoText.Length
            oReturn.bAppend(sCryptoText)
        End If

        oReturn.bAppend("</DatenTeil>")

        Return True

    End Function

    ''' <summary>
    ''' Wraps the header and the data in Nutzdatenblock. A False from either part returns before the
    ''' closing tag, and the callers then return False and "" in turn, so the partial buffer is
    ''' never used.
    ''' </summary>
    Private Shared Function mbAddNutzdatenblock(ByVal oclientinfo As SysData2.ClientInfo, _
                                                    ByVal oReturn As Sys.Tools.FastString, _
                                                    ByVal oParams As SysTools2) As Boolean

        oReturn.bAppend("<Nutzdatenblock>")

        If mbAddNutzdatenHeader(oclientinfo, oReturn, oParams) = False Then
            Return False
        End If

        If mbAddNutzdaten(oclientinfo, oReturn, oParams) = False Then
            Return False
        End If

        oReturn.bAppend("</Nutzdatenblock>")

        Return True

    End Function

    Private Shared Function mbAddNutzdatenHeader(ByVal oclientinfo As SysData2.ClientInfo, _
                                                    ByVal oReturn As Sys.Tools.FastString, _
                                                    ByVal oParams As SysTools2) As Boolean

        Dim soXML As New SysXml2
        Dim sClientName As String
        Dim sClientStreet As String
        Dim sClientPostalCode As String
        Dim sClientCity As String
        Dim sClientPhoneNr As String
        Dim sClientEMail As String

        Dim sProgrammVersion As String = ""
        ' The program version is Version/Desc from an XML file in the application path, followed
        ' by Version/Build in parentheses. For example, Desc "5.2" and Build "118" give "5.2
        ' (118)". A missing file or an empty Desc leaves the version empty.
        If soXML.load(oclientinfo.sAppPath & "\dorrador.xml") = True Then
            sProgrammVersion = SysXml.gsGetXMLSubNodeText(soXML.documentElement, "Version/Desc", "")
            If sProgrammVersion <> "" Then
                sProgrammVersion = sProgrammVersion & " (" & SysXml.gsGetXMLSubNodeText(soXML.documentElement, "Version/Build", "") & ")"
            End If
        End If

        oReturn.bAppend("<NutzdatenHeader version=""10"">")
        mbAddNode(oReturn, "NutzdatenTicket", "1")

        oReturn.bAppend("<Empfaenger id=""F"">")
        ' The finance office number for the chosen division becomes the content of Empfaenger.
        oReturn.bAppend(Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_FinanceOfficeNumber", , oParams.lProp("Division")))
        oReturn.bAppend("</Empfaenger>")

        oReturn.bAppend("<Hersteller>")
        mbAddNode(oReturn, "ProduktName", "dorrador.FMS")
        mbAddNode(oReturn, "ProduktVersion", sProgrammVersion)
        oReturn.bAppend("</Hersteller>")

        ' The name parts are joined with a space, so an empty second part leaves a trailing space.
        sClientName = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Name", , oParams.lProp("Division")) & " " & _
                    Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Name2", , oParams.lProp("Division"))

        sClientStreet = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Street", , oParams.lProp("Division")) & " " & _
                    Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Number", , oParams.lProp("Division"))
        sClientPostalCode = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_PostalCode", , oParams.lProp("Division"))
        sClientCity = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_City", , oParams.lProp("Division"))
        sClientPhoneNr = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_PhoneNr", , oParams.lProp("Division"))
        sClientEMail = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_EMail", , oParams.lProp("Division"))

        ' The supplier line lists name, street, postal code, city, a fixed country, phone and
        ' e-mail in that order, separated by semicolons; empty values keep their separators.
        mbAddNode(oReturn, "DatenLieferant", sClientName & ";" & sClientStreet & ";" & sClientPostalCode & ";" & sClientCity & ";" & "Deutschland" & ";" & sClientPhoneNr & ";" & sClientEMail)

        oReturn.bAppend("</NutzdatenHeader>")

        Return True

    End Function

    Private Shared Function mbAddNutzdaten(ByVal oclientinfo As SysData2.ClientInfo, _
                                                    ByVal oReturn As Sys.Tools.FastString, _
                                                    ByVal oParams As SysTools2) As Boolean

        Dim sEMail As String
        Dim sCity As String
        ' The form version is the first four characters of Version plus "01", so it is the
        ' declaration year followed by 01 whatever the period. With an empty Version it is just
        ' "01".
        Dim sElsterVersion As String = Left(oParams.sProp("Version"), 4) & "01"
        Dim sClientName As String
        Dim sClientStreet As String
        Dim sClientPostalCode As String
        Dim sClientPhoneNr As String

        sClientName = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Name", , oParams.lProp("Division")) & " " & _
                    Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Name2", , oParams.lProp("Division"))

        sClientStreet = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Street", , oParams.lProp("Division")) & " " & _
                    Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Number", , oParams.lProp("Division"))
        sClientPostalCode = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_PostalCode", , oParams.lProp("Division"))
        sCity = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_City", , oParams.lProp("Division"))
        sClientPhoneNr = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_PhoneNr", , oParams.lProp("Division"))
        sEMail = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_EMail", , oParams.lProp("Division"))

        oReturn.bAppend("<Nutzdaten>")
        oReturn.bAppend("<Anmeldungssteuern art=""UStVA"" version=""" & sElsterVersion & """ >")

        oReturn.bAppend("<DatenLieferant>")
        mbAddNode(oReturn, "Name", sClientName)
        mbAddNode(oReturn, "Strasse", sClientStreet)
        mbAddNode(oReturn, "PLZ", sClientPostalCode)
        mbAddNode(oReturn, "Ort", sCity)
        mbAddNode(oReturn, "Telefon", sClientPhoneNr)
        mbAddNode(oReturn, "Email", sEMail)
        oReturn.bAppend("</DatenLieferant>")

        ' The creation date is today's local date as year, two-digit month and two-digit day;
        ' month 7 and day 5 give "07" and "05".
        mbAddNode(oReturn, "Erstellungsdatum", Date.Today.Year & Right("0" & Date.Today.Month, 2) & _
                        Right("0" & Date.Today.Day, 2))

        oReturn.bAppend("<Steuerfall>")

        If mbAddUmsatzsteuervoranmeldung(oclientinfo, oReturn, oParams) = False Then
            Return False
        End If

        oReturn.bAppend("</Steuerfall>")
        oReturn.bAppend("</Anmeldungssteuern>")
        oReturn.bAppend("</Nutzdaten>")

        Return True

    End Function

    ''' <summary>
    ''' Writes the Umsatzsteuervoranmeldung element: year, period, tax number, the optional Kz
    ''' flags, the Kz09 text, one node per list position that has an Elster name, and finally Kz83
    ''' as the sum of the tax positions.
    ''' </summary>
    Private Shared Function mbAddUmsatzsteuervoranmeldung(ByVal oclientinfo As SysData2.ClientInfo, _
                                                    ByVal oReturn As Sys.Tools.FastString, _
                                                    ByVal oParams As SysTools2) As Boolean

        Dim sVATID As String
        Dim sAnmeldungsText As String
        Dim sKz22 As String
        Dim sKz26 As String
        Dim sKz29 As String
        Dim sKz10 As String
        Dim sIDHersteller As String
        Dim sName As String
        Dim sTelefon As String
        Dim sTaetigkeit As String
        Dim sFirma As String
        Dim lListID As Integer = oParams.lProp("RecordID")
        Dim oRead As Sys.Data.Recordset
        Dim cSumOfTaxes As Decimal
        Dim sAmount As String

        sVATID = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_VATID", , oParams.lProp("Division"))
        sKz22 = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Kz22", , oParams.lProp("Division"))
        sKz26 = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Kz26", , oParams.lProp("Division"))
        sKz29 = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Kz29", , oParams.lProp("Division"))
        sKz10 = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_Kz10", , oParams.lProp("Division"))

        ' The flags that decide the Kz22, Kz26, Kz29 and Kz10 nodes below are taken from the
        ' caller's oParams.
        sKz22 = oParams.sProp("Kz22")
        sKz26 = oParams.sProp("Kz26")
        sKz29 = oParams.sProp("Kz29")
        sKz10 = oParams.sProp("Kz10")

        sIDHersteller = oParams.sProp("HerstellerID")

        sName = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_TName", , oParams.lProp("Division")) & " " & _
                Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_TName2", , oParams.lProp("Division"))
        sTelefon = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_PhoneNr", , oParams.lProp("Division"))
        sTaetigkeit = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_JobDescription", , oParams.lProp("Division"))
        sFirma = Sys.Main.GeneralProperties.gsGetGeneralProperty(oclientinfo, "VATDeclaration_TClientName", , oParams.lProp("Division"))

        ' Kz09 joins HerstellerID, contact name, activity, phone, an empty field and company name
        ' with asterisks; the doubled asterisk produces that empty field.
        sAnmeldungsText = sIDHersteller & "*" & sName & "*" & sTaetigkeit & "*" & sTelefon & "**" & sFirma

        oReturn.bAppend("<Umsatzsteuervoranmeldung>")
        mbAddNode(oReturn, "Jahr", oParams.sProp("Year"))
        mbAddNode(oReturn, "Zeitraum", oParams.sProp("Period"))
        mbAddNode(oReturn, "Steuernummer", sVATID)
        ' Each flag writes its node, with value 1, only when it equals "-1". The nodes are written
        ' in the order Kz22, Kz29, Kz26, Kz10.
        If sKz22 = "-1" Then mbAddNode(oReturn, "Kz22", "1")
        If sKz29 = "-1" Then mbAddNode(oReturn, "Kz29", "1")
        If sKz26 = "-1" Then mbAddNode(oReturn, "Kz26", "1")

        If sKz10 = "-1" Then mbAddNode(oReturn, "Kz10", "1")

        mbAddNode(oReturn, "Kz09", sAnmeldungsText)

        cSumOfTaxes = CDec(0)

        ' Joins the list positions to their definitions. The Elster column supplies the element
        ' name for each amount, and ElsterDecimals supplies its precision.
        oRead = SysData.grsGetDBRecordset(oclientinfo, "tdVATDeclarationPos.Elster,tdVATDeclarationListPos.Amount,tdVATDeclarationPos.ElsterDecimals,tdVATDeclarationPos.IsTaxPos", _
                            "tdVATDeclarationListPos INNER JOIN tdVATDeclarationPos ON tdVATDeclarationListPos.VATPosNr = tdVATDeclarationPos.PosNr ", _
                            "ListID=" & lListID, "", "", SysData1.wfEnumDataSources.ListOfValues)

        Do While Not oRead.EOF
            ' Positions without an Elster name are not written, but they still count toward the
            ' tax sum when flagged as tax positions.
            If oRead.Fields("Elster").sValue <> "" Then
                sAmount = SysTools.gsFormatNumber(oRead.Fields("Amount").cValue, oRead.Fields("ElsterDecimals").lValue)
                ' These two replaces turn a formatted amount such as "1.234,50" into "1234.50":
                ' the thousands dots are removed first, then the decimal comma becomes a dot. In
                ' the reverse order the new decimal dot would be removed as well.
                sAmount = Replace(sAmount, ".", "", , , CompareMethod.Binary)
                sAmount = Replace(sAmount, ",", ".", , , CompareMethod.Binary)

                mbAddNode(oReturn, oRead.Fields("Elster").sValue, sAmount)
            End If

            ' Kz83 adds up every IsTaxPos amount at full precision, and rounds only when the total
            ' is formatted to two decimals below.
            If oRead.Fields("IsTaxPos").bValue = True Then
                cSumOfTaxes = cSumOfTaxes + oRead.Fields("Amount").cValue
            End If

            oRead.MoveNext()
        Loop

        sAmount = SysTools.gsFormatNumber(cSumOfTaxes, 2)
        sAmount = Replace(sAmount, ".", "", , , CompareMethod.Binary)
        sAmount = Replace(sAmount, ",", ".", , , CompareMethod.Binary)

        mbAddNode(oReturn, "Kz83", sAmount)
        oReturn.bAppend("</Umsatzsteuervoranmeldung>")

        Return True

    End Function

    ''' <summary>
    ''' The value is written with "&", "<" and ">" escaped as XML entities. A line
    ''' break follows each element.
    ''' </summary>
    Private Shared Function mbAddNode(ByVal oReturn As Sys.Tools.FastString, _
                                            ByVal sNodeName As String, _
                                            ByVal sNodeValue As String) As Boolean

        ' The element name is used as given, so callers must pass a valid XML name, such as the
        ' Elster column values.
        oReturn.bAppend("<" & sNodeName & ">")
        oReturn.bAppend(Replace(Replace(Replace(sNodeValue, "&", "&amp;"), "<", "&lt;"), ">", "&gt;"))
        oReturn.bAppend("</" & sNodeName & ">")
        oReturn.bAppend(vbNewLine)

        Return True

    End Function

    ''' <summary>
    ''' Loads the recipient certificate from a fixed .cer file below the application path and stores
    ''' it in oParams under X509Certificate2, where mbEncryptData reads it. An unreadable or missing
    ''' file makes the constructor throw, which adds a translated message to oErrors and returns
    ''' False.
    ''' </summary>
    Private Shared Function mbGetCertificate(ByVal oclientinfo As SysData2.ClientInfo, _
                                            ByVal oParams As SysTools2) As Boolean

        Dim oX509 As X509Certificate2 = Nothing

        Try
            oX509 = New X509Certificate2(oclientinfo.sAppPath & "\ie50\accounting\VAT\VATDeclaration\Elster\Elster2Cry.b64.cer")

            oParams.Prop("X509Certificate2") = oX509

            If oParams.oProp("X509Certificate2") Is Nothing Then
                oclientinfo.oErrors.bAdd(SysDicts.gsTranslate(oclientinfo, "Es wurde kein Zertifikat gefunden."))
                Return False
            End If

            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(SysDicts.gsTranslate(oclientinfo, "Fehler bei dem Erzeugen des Verschlüsselungsschlüssel.") & vbNewLine & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Replaces sValue in place. Its ISO-8859-1 bytes are GZip-compressed, wrapped in a CMS
    ''' envelope for the certificate, and the encoded envelope is returned as Base64. On any
    ''' exception sValue keeps its old text and a translated message is added to oErrors.
    ''' </summary>
    Private Shared Function mbEncryptData(ByVal oclientinfo As SysData2.ClientInfo, _
                                                ByVal oParams As SysTools2, _
                                                ByRef sValue As String, _
                                                ByVal bWithCompression As Boolean) As Boolean


        Dim oX509 As X509Certificate2
        Dim bData() As Byte

        Try

            oX509 = CType(oParams.oProp("X509Certificate2"), X509Certificate2)

            ' The text is converted to ISO-8859-1, as the document's header declares, before compression.
            bData = System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(sValue)

            Dim oStream As New MemoryStream
            Dim oZipStream As New GZipStream(oStream, CompressionMode.Compress)
            oZipStream.Write(bData, 0, bData.Length)
            oZipStream.Flush()
            ' The GZip stream must be closed before the buffer is read, because closing writes the
            ' remaining compressed data and the trailer. ToArray still works on the closed
            ' MemoryStream.
            oZipStream.Close()

            oStream.Close()
            Dim bCompressed() As Byte = oStream.ToArray()

            Dim oCMSContent As New ContentInfo(bCompressed)
            Dim oEnvelopedCms As New EnvelopedCms(oCMSContent)

            Dim oCMSRecipient As New CmsRecipient(oX509)
            ' Encryption uses the certificate's public key, so only the holder of the matching
            ' private key can open the content.
            oEnvelopedCms.Encrypt(oCMSRecipient)

            Dim bBytes() As Byte = oEnvelopedCms.Encode()
            Dim sEncodedValue As String = Convert.ToBase64String(bBytes)

            sValue = sEncodedValue
            Return True

        Catch ex As Exception
            oclientinfo.oErrors.bAdd(SysDicts.gsTranslate(oclientinfo, "Fehler bei dem Verschlüsseln eines Wertes.") & vbNewLine & ex.Message)
            Return False
        End Try


    End Function

    Private Shared Function mbDecryptData(ByVal oclientinfo As SysData2.ClientInfo, _
                                            ByVal oParams As SysTools2, _
                                            ByRef sValue As String, _
                                            ByVal bWithCompression As Boolean) As Boolean

        Return False

    End Function

    ''' <summary>
    ''' Records one response document for a VAT list. It reads the ticket, return code and return
    ''' text from the TransferHeader, inserts a tdElsterLog row under a new LogID, and stores the
    ''' full XML and any error text as memo fields. Returns False without writing when lListID is 0
    ''' or no document is given; otherwise it returns True.
    ''' </summary>
    Public Shared Function gbWriteElsterLog(ByVal oClientInfo As SysData2.ClientInfo, _
                                                ByVal lListID As Integer, _
                                                ByVal oXml As SysXml2) As Boolean


        Dim lLogID As Integer
        Dim oNode As SysXml3
        Dim sRCCode As String = ""
        Dim sAdditionalErrorCode As String = ""
        Dim sErrorText As String = ""
        Dim sAdditionalErrorText As String = ""
        Dim sInsert As String
        Dim sTicket As String = ""
        Dim oParams As SysTools2
        Dim sDataTeil As String

        If lListID = 0 Or oXml Is Nothing Then Return False

        'RC CODE LESEN
        oNode = oXml.selectSingleNode("//*/Elster/TransferHeader/TransferTicket")
        If Not oNode Is Nothing Then
            sTicket = oNode.text
        End If

        oNode = oXml.selectSingleNode("//*/Elster/TransferHeader/RC/Rueckgabe/Code")
        If Not oNode Is Nothing Then
            sRCCode = oNode.text
        End If

        oNode = oXml.selectSingleNode("//*/Elster/TransferHeader/RC/Rueckgabe/Text")
        If Not oNode Is Nothing Then
            sErrorText = oNode.text
        End If


        ' Only a return code of "0" leads to reading DatenTeil and loading the certificate into a
        ' new property object.
        If sRCCode = "0" Then
            sDataTeil = ""

            oParams = New SysTools2

            oNode = oXml.selectSingleNode("//*/Elster/DatenTeil")
            If Not oNode Is Nothing Then
                sDataTeil = oNode.text
            End If

            If sDataTeil <> "" Then
                mbGetCertificate(oClientInfo, oParams)
                mbDecryptData(oClientInfo, oParams, sDataTeil, True)
            End If
        End If

        ' The LogID is fetched before the insert so that the memo updates below address the same
        ' row.
        lLogID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdElsterLog")

        ' Text values pass through gsStr2Sql and the timestamp through gsDateTime2Sql; the two IDs
        ' are integers turned into text with CStr.
        sInsert = "INSERT INTO tdElsterLog (LogID,VATListID,UserName,LogDate,ErrorCode,ErrorCode2,Ticket) VALUES(" & CStr(lLogID) & "," & CStr(lListID) & "," & Sys.Data.DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & ", " & Sys.Data.DataTools.gsDateTime2Sql(Date.Now) & ", " & Sys.Data.DataTools.gsStr2Sql(sRCCode) & ", " & Sys.Data.DataTools.gsStr2Sql(sAdditionalErrorCode) & ", " & Sys.Data.DataTools.gsStr2Sql(sTicket) & ")"

        Sys.Data.DataMethods2.glDBExecute(oClientInfo, sInsert)
        ' The insert must run first, because the memo updates only change an existing row selected
        ' by LogID.
        Sys.Data.DataMethods2.gbUpdateMemo(oClientInfo, "tdElsterLog", "LogText", oXml.xml, "LogID=" & lLogID)

        ' ErrorText is written only when the response carried a return text, so the column stays
        ' untouched otherwise.
        If Not sErrorText = "" Then
            Sys.Data.DataMethods2.gbUpdateMemo(oClientInfo, "tdElsterLog", "ErrorText", sErrorText, "LogID=" & lLogID)
        End If

        If Not sAdditionalErrorText = "" Then
            Sys.Data.DataMethods2.gbUpdateMemo(oClientInfo, "tdElsterLog", "ErrorText", sAdditionalErrorText, "LogID=" & lLogID)
        End If

        Return True

    End Function

End Class
