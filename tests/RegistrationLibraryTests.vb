Imports System.IO
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.ASPRegistration
Imports Xunit

' Part 007 as a library: partner calls, leads, mails, subscription changes, editions and prices.
<Collection("Core")>
Public Class RegistrationLibraryTests
    Private ReadOnly moCore As CoreFixture

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    ''' <summary>
    ''' Returns the single value from gvntGetParamValue as a String, so counts and IDs are compared
    ''' as text such as "1"; lDataSource selects the database, and the tests pass 2 or 3.
    ''' </summary>
    Private Shared Function msValue(ByVal oCI As ClientInfo, ByVal lDataSource As Integer, ByVal sSql As String, ByVal ParamArray avValues() As Object) As String
        Return CStr(DataParams.gvntGetParamValue(oCI, sSql, lDataSource, "", avValues))
    End Function

    <Theory>
    <InlineData(2, "WWS8191,CRM511,MIS511,BAS511", "Business.ON!", 0, 2, 1, 0, "547 €", "249 €")>
    <InlineData(9, "WWS8191,CRM511,PPS511,ECO511,CMS511,MIS511,HRM511,BAS511,FMS511", "", 0, 0, 0, 0, "kostenlos", "")>
    Public Sub EditionPackageAndPrice(ByVal lPackageID As Integer, ByVal sEdition As String, ByVal sName As String, ByVal l1 As Integer, ByVal l3 As Integer, ByVal l5 As Integer, ByVal l10 As Integer, ByVal sPriceCalc As String, ByVal sPrice5 As String)
        Assert.Equal(sEdition, ToolFunctions.gsDetermineEdition(lPackageID))
        Assert.Equal(sName, ToolFunctions.gsGetPackageName(lPackageID))
        ' gsGetPackageName is also called with the edition list: for package 9 it is expected to
        ' return "Business.World", although the lookup by ID returns an empty name.
        Assert.Equal(If(lPackageID = 9, "Business.World", sName), ToolFunctions.gsGetPackageName(sEdition))
        ' gsGetPriceCalc takes the package and four counts: package 2 with 0, 2, 1, 0 gives "547
        ' €", and package 9 with all zeros gives "kostenlos".
        Assert.Equal(sPriceCalc, ToolFunctions.gsGetPriceCalc(lPackageID, l1, l3, l5, l10))
        ' The quantity is 3 only for package 1, which neither data row uses, so both rows ask for
        ' the price at 5.
        Assert.Equal(sPrice5, ToolFunctions.gsGetPrice(lPackageID, If(lPackageID = 1, 3, 5)))
    End Sub

    <Fact>
    Public Sub HostingPartnerCalls()
        Dim oCI As ClientInfo = goClient(moCore)
        ' colReceived collects, per partner method name, the messages the partner received; a
        ' count taken before a call is the index of the message that call adds.
        Dim oPartner As PartnerSystem.Server = goPartner(oCI)
        Assert.True(Hosting.bCheckUserName(oCI, "neu4711"))
        Assert.Equal("neu4711", Hosting.sCreateUser(oCI, "<tsUsers><RECORD><UserName>neu4711</UserName></RECORD></tsUsers>"))
        ' the partner now knows the name: a second user of that name gets a number
        Assert.False(Hosting.bCheckUserName(oCI, "neu4711"))
        ' The same requested name, now taken, comes back with "1" appended: neu4711 becomes
        ' neu47111.
        Assert.Equal("neu47111", Hosting.sCreateUser(oCI, "<tsUsers><RECORD><UserName>neu4711</UserName></RECORD></tsUsers>"))
        Dim lCount As Integer = oPartner.colReceived("UpdateHosting").Count
        Dim sResponse As String = ""
        ' The same client is passed for both client arguments; sResponse is filled by reference
        ' and must read "OK".
        Assert.True(Hosting.bUpdateHostingData(oCI, oCI, "ChangePackage", sResponse))
        Assert.Equal("OK", sResponse)
        Assert.Contains("<MethodName>ChangePackage</MethodName>", oPartner.colReceived("UpdateHosting")(lCount))
        Assert.True(Hosting.bCreateUserData(oCI, oCI, "Admin", sResponse))
        Assert.Contains("<tsUserDatabases>", oPartner.colReceived("TransferUserData").Last())
        ' one well-formed document
        Dim oXml As New Xml.XmlDocument
        ' LoadXml throws on malformed text, and the XPath then requires DlgParams as the root with
        ' a tsUserEditions child.
        oXml.LoadXml(oPartner.colReceived("TransferUserData").Last())
        Assert.NotNull(oXml.SelectSingleNode("/DlgParams/tsUserEditions"))
    End Sub

    <Fact>
    Public Sub HostingDemoUserRegistersAtPartnerAndStoresUser()
        Dim oCI As ClientInfo = goClient(moCore)
        Dim oUser As New HostingDemoUser
        oUser.sUserID = "hdemo1"
        oUser.sFirstName = "Hanna"
        oUser.sLastName = "Demo"
        oUser.sEmail = "hanna@demo.example"
        Assert.True(oUser.bCheckUserName(oCI))
        Assert.True(oUser.bCreateUserData(oCI))
        ' The initials HD001 and language D are expected in tdHostingUsers even though the test
        ' sets neither on oUser.
        Assert.Equal("HD001", msValue(oCI, 2, "SELECT UserInitials FROM tdHostingUsers WHERE UserName=@p0", "hdemo1"))
        Assert.Equal("D", msValue(oCI, 2, "SELECT UserLanguage FROM tdHostingUsers WHERE UserName=@p0", "hdemo1"))
        Assert.False(oUser.bCheckUserName(oCI))
        Assert.True(goPartner(oCI).bUserExists("hdemo1"))
    End Sub

    <Fact>
    Public Sub HostingDemoUserWithTakenNameGetsNumber()
        Dim oCI As ClientInfo = goClient(moCore)
        ' Both passes request hgast: the first user gets it, and the second, finding it taken,
        ' gets hgast1 written back into sUserID, with exactly one stored row per name.
        For Each sLogin As String In {"hgast", "hgast1"}
            Dim oUser As New HostingDemoUser
            oUser.sUserID = "hgast"
            oUser.sFirstName = "Greta"
            oUser.sLastName = "Gast"
            oUser.sEmail = "greta@gast.example"
            Assert.True(oUser.bCreateUserData(oCI))
            Assert.Equal(sLogin, oUser.sUserID)
            Assert.Equal("1", msValue(oCI, 2, "SELECT COUNT(*) FROM tdHostingUsers WHERE UserName=@p0", sLogin))
        Next
    End Sub

    <Fact>
    Public Sub LeadIsCreatedAndTransferredToPartner()
        Dim oCI As ClientInfo = goClient(moCore)
        Dim oPartner As PartnerSystem.Server = goPartner(oCI)
        Dim lAddressID As Integer = RecordID.glGetNextRecordID(oCI, "tdAddresses")
        DataParams.glParamExecute(oCI, "INSERT INTO tdAddresses (AddressID, Name1) VALUES (@p0, 'Lead GmbH')", PublicEnums.glDataSourceCustomer, lAddressID)
        Dim lHostingID As Integer = RecordID.glGetNextRecordID(oCI, "tdHosting")
        DataParams.glParamExecute(oCI, "INSERT INTO tdHosting (HostingID, PackageID, UserCount) VALUES (@p0, 2, 3)", PublicEnums.glDataSourceCustomer, lHostingID)
        ' The lead is built from a hosting row with package 2 and an address named 'Lead GmbH',
        ' both inserted just above with IDs from glGetNextRecordID.
        Dim lLeadID As Integer = ToolFunctions.lCreateLead(oCI, lHostingID, lAddressID)
        Assert.True(lLeadID > 0)
        Dim lLeads As Integer = oPartner.colReceived("TransferLeads").Count
        Assert.True(ToolFunctions.bTransferLead(oCI, lLeadID, lHostingID, True))
        ' After the transfer, the lead names partner 1 as its receiver, the hosting row points
        ' back to the lead, and exactly one transfer row is logged.
        Assert.Equal("1", msValue(oCI, 2, "SELECT ReceiverPartnerID FROM tdLeads WHERE LeadID=@p0", lLeadID))
        Assert.Equal(CStr(lLeadID), msValue(oCI, 2, "SELECT LeadID FROM tdHosting WHERE HostingID=@p0", lHostingID))
        Assert.Equal("1", msValue(oCI, 2, "SELECT COUNT(*) FROM tdLeadTransfers WHERE LeadID=@p0", lLeadID))
        Assert.Contains("Lead GmbH", oPartner.colReceived("TransferLeads")(lLeads))
        ' The address name travels in the lead message, and the hosting row's package 2 travels in
        ' the latest contracts message.
        Assert.Contains("<PackageID>2</PackageID>", oPartner.colReceived("TransferContracts").Last())
    End Sub

    <Fact>
    Public Sub NewPasswordMailChangesPassword()
        Dim oCI As ClientInfo = goClient(moCore)
        Dim sMails As String = gsNewMailFolder()
        DataParams.glParamExecute(oCI, "INSERT INTO tsUsers (UserName, UserPWD, UserInitials, UserEMail, InActive) VALUES ('vergessen', 'x', 'VG001', 'vg@firma.example', 0)", PublicEnums.glDataSourceSystem)
        Assert.True(ToolFunctions.gbSendNewPassword(oCI, "vergessen"))
        ' Single fails unless exactly one mail was written to the new folder.
        Dim sMail As String = gasMails(sMails).Single()
        Assert.Contains("vg@firma.example", sMail)
        Assert.Contains("support@company.example", sMail)
        ' The stored password replaces the inserted 'x' and is read back through gsDecryptString;
        ' the plain value must be six characters long and appear in the mail.
        Dim sPwd As String = dorrador.Sys.Tools.StringFunctions.gsDecryptString(msValue(oCI, 3, "SELECT UserPWD FROM tsUsers WHERE UserName='vergessen'"))
        Assert.Equal(6, sPwd.Length)
        Assert.Contains(sPwd, sMail)
    End Sub

    <Theory>
    <InlineData(2, "ASP-Vertrag-4.6.07.pdf")>
    <InlineData(1, "ASP-Vertrag-Team-ON-4.6.07.pdf")>
    Public Sub ConfirmationMailCarriesLinkAndContract(ByVal lPackageID As Integer, ByVal sContract As String)
        Dim oCI As ClientInfo = goClient(moCore)
        oCI.sAppPath = gsWebFolder()   ' the contracts ship there
        Dim sMails As String = gsNewMailFolder()
        Dim lHostingID As Integer = RecordID.glGetNextRecordID(oCI, "tdHosting")
        ' The Guid 'abc123' is expected in the confirmation link, and ContactAddrTitle with
        ' ContactLastName make up the salutation checked below.
        DataParams.glParamExecute(oCI, "INSERT INTO tdHosting (HostingID, Guid, PackageID, UserCount, UserCount3, ContactEmail, ContactAddrTitle, ContactLastName) VALUES (@p0, 'abc123', @p1, 3, 1, 'kunde@firma.example', 'Frau', 'Kunde')", PublicEnums.glDataSourceCustomer, lHostingID, lPackageID)
        Assert.True(ToolFunctions.bCreateConfirmMail(oCI, lHostingID))
        Dim sMail As String = gasMails(sMails).Single()
        Assert.Contains("confirmAbo.aspx?HostingID=abc123", sMail)
        Assert.Contains("Sehr geehrte Frau Kunde", sMail)
        ' The attached contract depends on the package: package 1 gets the Team-ON file and
        ' package 2 the plain contract.
        Assert.Contains(sContract, sMail)
    End Sub

    <Theory>
    <InlineData(0, 4, 0, 0, True, 12)>
    <InlineData(0, 1, 0, 0, False, 10)>
    Public Sub UserCountChangeMailsAndRaises(ByVal l1 As Integer, ByVal l3 As Integer, ByVal l5 As Integer, ByVal l10 As Integer, ByVal bRaised As Boolean, ByVal lMaxAfter As Integer)
        Dim oCI As ClientInfo = goClient(moCore)
        Dim sMails As String = gsNewMailFolder()
        Try
            ' Raised and lowered are expected as opposites in both rows: a third count of 4 is a
            ' raise that leaves MaxUserCount at 12, and a third count of 1 is a lowering that
            ' leaves it at 10.
            Assert.Equal(bRaised, ToolFunctions.bIsUserCountRaised(oCI, l1, l3, l5, l10))
            Assert.Equal(Not bRaised, ToolFunctions.bIsUserCountLowered(oCI, l1, l3, l5, l10))
            Assert.True(ToolFunctions.gbChangeUserCount(oCI, l1, l3, l5, l10))
            ' Each change is expected to write exactly two mails.
            Assert.Equal(2, gasMails(sMails).Length)
            Assert.Equal(CStr(lMaxAfter), msValue(oCI, 3, "SELECT MaxUserCount FROM tsDatabases WHERE DatabaseName='wfUser_Demo'"))
        Finally
            ' Puts wfUser_Demo back to 10 seats and a UserCount3 of 0 even when an assertion
            ' fails, since other tests read the same database row.
            DataParams.glParamExecute(oCI, "UPDATE tsDatabases SET MaxUserCount=10, UserCount3=0 WHERE DatabaseName='wfUser_Demo'", PublicEnums.glDataSourceSystem)
        End Try
    End Sub

    <Fact>
    Public Sub DatabaseUserIsAddedWithinSeats()
        Dim oCI As ClientInfo = goClient(moCore)
        gsNewMailFolder()
        Dim oUser As New DatabaseUser
        oUser.sUserID = "mitarbeiter1"
        oUser.sFirstName = "Max"
        oUser.sLastName = "Arbeiter"
        oUser.sUserEmail = "max@firma.example"
        oUser.sUserLanguage = "D"
        oUser.sAddrTitle = "Herr"
        Dim sMsg As String = ""
        ' bCheckEdition fills sMsg by reference; with seats free it passes and the message is not
        ' checked.
        Assert.True(oUser.bCheckEdition(oCI, "CRM503,BAS511", sMsg))
        Dim sResult As String = oUser.gsAddNewDatabaseUser(oCI, "wfUser_Demo", "CRM503,BAS511", True)
        ' sResult doubles as the failure message, so an error text from gsAddNewDatabaseUser shows
        ' in the test output.
        Assert.True(sResult = "OK", sResult)
        Assert.Equal("wfUser_Demo", msValue(oCI, 3, "SELECT AspDatabaseName FROM tsUsers WHERE UserName='mitarbeiter1'"))
        ' sUserInitials is read after the add, so it holds whatever initials gsAddNewDatabaseUser
        ' assigned; an employee row must carry them as its UserAccount.
        Assert.NotEqual("", msValue(oCI, 2, "SELECT EmployeeID FROM tdEmployees WHERE UserAccount=@p0", oUser.sUserInitials))
        ' all seats taken (the new user's among them): no further user
        Dim lUsers As Integer = CInt(msValue(oCI, 3, "SELECT COUNT(*) FROM tsUsers WHERE AspDatabaseName='wfUser_Demo' AND (InActive=0 OR InActive IS NULL)"))
        DataParams.glParamExecute(oCI, "UPDATE tsDatabases SET MaxUserCount=@p0 WHERE DatabaseName='wfUser_Demo'", PublicEnums.glDataSourceSystem, lUsers)
        Try
            Assert.False(oUser.bCheckEdition(oCI, "CRM503,BAS511", sMsg))
            Assert.Contains("keine weiteren Benutzer", sMsg)
        Finally
            ' Restores the seat limit of 10 whether or not the check passed.
            DataParams.glParamExecute(oCI, "UPDATE tsDatabases SET MaxUserCount=10 WHERE DatabaseName='wfUser_Demo'", PublicEnums.glDataSourceSystem)
        End Try
    End Sub

    <Fact>
    Public Sub PackageChangeMailsAndUpgradesDatabase()
        Dim oCI As ClientInfo = goClient(moCore)
        Dim sMails As String = gsNewMailFolder()
        ' The contact address receives the change mail, and the stored PackageID of '1' is
        ' expected to become '2'.
        DataParams.glParamExecute(oCI, "INSERT INTO tdGeneralProperties (PropertyName, PropertyValue, FiscalYear, DivisionNr) VALUES ('ContactEMail', 'chef@demo.example', 0, 0), ('PackageID', '1', 0, 0)", PublicEnums.glDataSourceCustomer)
        DataParams.glParamExecute(oCI, "UPDATE tsDatabases SET UserCount1=3 WHERE DatabaseName='wfUser_Demo'", PublicEnums.glDataSourceSystem)
        Try
            Assert.True(ToolFunctions.bChangePackage(oCI, 1, 2))
            Assert.Contains(gasMails(sMails), Function(sMail) sMail.Contains("chef@demo.example"))
            ' One concatenated value checks three columns: package 2, the package-2 edition list
            ' from the theory above, and a UserCount3 of 1 after UserCount1 was set to 3.
            Assert.Equal("2|WWS8191,CRM511,MIS511,BAS511|1", msValue(oCI, 3, "SELECT CAST(PackageID AS nvarchar) + '|' + Edition + '|' + CAST(UserCount3 AS nvarchar) FROM tsDatabases WHERE DatabaseName='wfUser_Demo'"))
            Assert.Equal("2", msValue(oCI, 2, "SELECT PropertyValue FROM tdGeneralProperties WHERE PropertyName='PackageID'"))
        Finally
            DataParams.glParamExecute(oCI, "UPDATE tsDatabases SET PackageID=1, Edition='CRM503,BAS511', UserCount1=1, UserCount3=0 WHERE DatabaseName='wfUser_Demo'", PublicEnums.glDataSourceSystem)
            ' The cleanup also removes a PackageIDNew property together with the two inserted
            ' ones.
            DataParams.glParamExecute(oCI, "DELETE FROM tdGeneralProperties WHERE PropertyName IN ('ContactEMail', 'PackageID', 'PackageIDNew')", PublicEnums.glDataSourceCustomer)
        End Try
    End Sub

    <Fact>
    Public Sub DemoUserBecomesProspectAndLeadAtPartner()
        Dim oCI As ClientInfo = goClient(moCore)
        Dim oPartner As PartnerSystem.Server = goPartner(oCI)
        gsNewMailFolder()
        ' The setting is switched to '-1' only for this test and back to '0' in the Finally block,
        ' so other tests see it at '0'.
        DataParams.glParamExecute(oCI, "UPDATE tsSettings SET SettingValue='-1' WHERE Setting='SaaSDemoUserTransferBusinessLink'", PublicEnums.glDataSourceSystem)
        Try
            Dim oUser As New DemoUser
            Assert.True(oUser.gbInitFromXML(oCI, "<DlgParams><UserLogIn>lead7</UserLogIn><UserFirstName>Lea</UserFirstName><UserLastName>Lead</UserLastName><UserCompany>Lead KG</UserCompany><UserCity>Kiel</UserCity><UserEmail>lea@lead.example</UserEmail><UserLanguage>D</UserLanguage></DlgParams>"))
            ' The same client serves as the hosting client, so the prospect and the user are
            ' written through one connection.
            oUser.oClientInfoHosting = oCI
            Dim lProspects As Integer = oPartner.colReceived("TransferProspects").Count
            Assert.Equal("OK", oUser.gsAddNewDemoUser(oCI, False))
            ' The prospect is found through its address, whose Name1 comes from UserCompany in the
            ' XML.
            Assert.NotEqual("", CStr(DataParams.gvntGetParamValue(oCI, "SELECT ProspectID FROM tdProspects p INNER JOIN tdAddresses a ON a.AddressID=p.AddressID WHERE a.Name1='Lead KG'", PublicEnums.glDataSourceCustomer, "")))
            Assert.Contains("Lead KG", oPartner.colReceived("TransferProspects")(lProspects))
        Finally
            DataParams.glParamExecute(oCI, "UPDATE tsSettings SET SettingValue='0' WHERE Setting='SaaSDemoUserTransferBusinessLink'", PublicEnums.glDataSourceSystem)
        End Try
    End Sub

End Class
