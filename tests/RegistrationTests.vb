Imports System.IO
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.ASPRegistration
Imports Xunit

' Part 007: registration from the pages (register.aspx, confirmAbo.aspx) and the registration,
' provisioning and subscription functions called as a library.
<Collection("Core")>
Public Class RegistrationTests
    ''' <summary>
    ''' Tests in the "Core" collection share this fixture, and xUnit does not run them in parallel
    ''' with each other.
    ''' </summary>
    Private ReadOnly moCore As CoreFixture

    Public Sub New(ByVal oCore As CoreFixture)
        moCore = oCore
    End Sub

    Private Shared Function msSys(ByVal oCI As ClientInfo, ByVal sSql As String, ByVal ParamArray avValues() As Object) As String
        Return CStr(DataParams.gvntGetParamValue(oCI, sSql, PublicEnums.wfEnumDataSources.wfSysData, "", avValues))
    End Function

    ''' <summary>
    ''' Same as msSys, but against the customer database.
    ''' </summary>
    Private Shared Function msCust(ByVal oCI As ClientInfo, ByVal sSql As String, ByVal ParamArray avValues() As Object) As String
        Return CStr(DataParams.gvntGetParamValue(oCI, sSql, PublicEnums.wfEnumDataSources.wfDataSourceDB, "", avValues))
    End Function

    ''' <summary>
    ''' Builds a url-encoded form with a fixed password "geheim1" and language D. The login and mail
    ''' are inserted without encoding, so callers pass only characters that need none.
    ''' </summary>
    Private Shared Function msForm(ByVal sLogin As String, ByVal sMail As String) As String
        Return "UserLogIn=" & sLogin & "&UserPWD=geheim1&UserTitle=Frau&UserFirstName=Erika&UserLastName=Muster&UserCompany=Muster+GmbH&UserCity=Berlin&UserEmail=" & sMail & "&UserLanguage=D&UserNewsletter=1"
    End Function

    <Fact>
    Public Sub RegisterPageRegistersDemoUser()
        Dim oCI As ClientInfo = goClient(moCore)
        Dim sMails As String = gsNewMailFolder()
        ' A non-Nothing form makes this a POST with an empty query.
        Dim sHtml As String = gsRunPage(New dorrador.Web.RegisterPage, "/ie50/useraccounts/register/register.aspx", "", msForm("erika7", "erika@muster.example"))
        Assert.True(sHtml.Contains("<p id=""Result"">OK</p>"), sHtml)
        Dim sInitials As String = msSys(oCI, "SELECT UserInitials FROM tsUsers WHERE UserName=@p0", "erika7")
        ' Only the prefix of the initials is checked. The full value then serves as the user key
        ' in tsUserDatabases and tsUserEditions below.
        Assert.StartsWith("EM", sInitials)
        ' The stored password is compared with gsEncryptString of the plain one, so the test
        ' follows that function rather than a fixed string.
        Assert.Equal(dorrador.Sys.Tools.StringFunctions.gsEncryptString("geheim1"), msSys(oCI, "SELECT UserPWD FROM tsUsers WHERE UserName=@p0", "erika7"))
        Assert.Equal("wfUser_Demo", msSys(oCI, "SELECT DatabaseName FROM tsUserDatabases WHERE UserID=@p0", sInitials))
        Assert.Equal("Muster GmbH", msSys(oCI, "SELECT UserCompany FROM tsUserAccountData WHERE UserLogin=@p0 AND UserAccountCreated=1", "erika7"))
        Assert.Equal("CRM511,WWS511,ECO511,CMS511,MIS511,PPS511,HRM511", msSys(oCI, "SELECT Edition FROM tsUserEditions WHERE UserName=@p0", sInitials))
        ' the welcome mail with the login data and the notification
        Dim asMails As String() = gasMails(sMails)
        ' Exactly two mails are expected; the Contains check only needs one of them to hold both
        ' the user's address and the password.
        Assert.Equal(2, asMails.Length)
        Assert.Contains(asMails, Function(s) s.Contains("erika@muster.example") AndAlso s.Contains("geheim1"))
    End Sub

    ''' <summary>
    ''' Each row breaks one rule and expects part of the refusal: the first lacks UserLanguage, the
    ''' second asks for the taken login Admin, the third's login decodes to "x%y", and the fourth
    ''' has a mail without "@".
    ''' </summary>
    <Theory>
    <InlineData("UserLogIn=x9&UserEmail=a@b.example&UserFirstName=A&UserLastName=B", "UserLanguage")>
    <InlineData("UserLogIn=Admin&UserEmail=a@b.example&UserFirstName=A&UserLastName=B&UserLanguage=D", "anderen Benutzernamen")>
    <InlineData("UserLogIn=x%25y&UserEmail=a@b.example&UserFirstName=A&UserLastName=B&UserLanguage=D", "Sonderzeichen")>
    <InlineData("UserLogIn=xyz8&UserEmail=kein-mail&UserFirstName=A&UserLastName=B&UserLanguage=D", "ltige E-Mailadresse")>
    Public Sub RegisterPageRefusesIncompleteOrTakenData(ByVal sForm As String, ByVal sMessage As String)
        Dim oCI As ClientInfo = goClient(moCore)
        ' The return value is unused; the new folder only keeps any mail from this test apart from
        ' other tests' folders.
        gsNewMailFolder()
        Dim sHtml As String = gsRunPage(New dorrador.Web.RegisterPage, "/ie50/useraccounts/register/register.aspx", "", sForm)
        Assert.True(sHtml.Contains(sMessage), sHtml)
        Assert.DoesNotContain("<p id=""Result"">OK</p>", sHtml)
    End Sub

    ''' <summary>
    ''' Inserts a hosting request with the next tdHosting ID, the given GUID and package, and
    ''' ConfirmedLink 0, then returns the ID. The confirm page finds the row through the GUID in its
    ''' query.
    ''' </summary>
    Private Shared Function mlNewHosting(ByVal oCI As ClientInfo, ByVal sGuid As String, ByVal lPackageID As Integer) As Integer
        Dim lHostingID As Integer = RecordID.glGetNextRecordID(oCI, "tdHosting")
        DataParams.glParamExecute(oCI, "INSERT INTO tdHosting (HostingID, Guid, Name1, Street, PostalCode, City, Email, PackageID, UserCount, UserCount1, UserCount3, UserCount5, UserCount10, ContactAddrTitle, ContactFirstName, ContactLastName, ContactEMail, Bank, BankNumber, BankAccountNumber, BankAccountOwner, ConfirmedLink) VALUES (@p0, @p1, 'Beispiel AG', 'Weg 1', '10115', 'Berlin', 'info@beispiel.example', @p2, 3, 0, 1, 0, 0, 'Herr', 'Hans', 'Beispiel', 'hans@beispiel.example', 'Bank', '100', '200', 'Beispiel AG', 0)",
                                  PublicEnums.wfEnumDataSources.wfDataSourceDB, lHostingID, sGuid, lPackageID)
        Return lHostingID
    End Function

    <Fact>
    Public Sub ConfirmAboPageProvisionsMasterUserOnce()
        Dim oCI As ClientInfo = goClient(moCore)
        Dim sMails As String = gsNewMailFolder()
        Dim sGuid As String = Guid.NewGuid().ToString("N")
        Dim lHostingID As Integer = mlNewHosting(oCI, sGuid, 2)
        ' Passing Nothing as the form makes this a GET carrying HostingID=<guid> in the query.
        Dim sHtml As String = gsRunPage(New dorrador.Web.ConfirmAboPage, "/ie50/useraccounts/register/confirmAbo.aspx", "HostingID=" & sGuid, Nothing)
        Assert.True(sHtml.Contains("Ihre Registrierung wurde best"), sHtml)
        ' Confirming the link sets ConfirmedLink of the row to 1.
        Assert.Equal("1", msCust(oCI, "SELECT ConfirmedLink FROM tdHosting WHERE HostingID=@p0", lHostingID))
        ' the master user of the hosted database, its customer with the account fields in their columns
        Assert.Equal("wfUser_Demo", msSys(oCI, "SELECT MasterUser FROM tsUsers WHERE UserName=@p0", "Admin_BeispielAG"))
        ' MAX picks the newest address with that name, since every run adds another row named the
        ' same.
        Dim sAddressID As String = msCust(oCI, "SELECT MAX(AddressID) FROM tdAddresses WHERE Name1='Beispiel AG'")
        ' Joining three columns with "|" checks all of them in one comparison.
        Assert.Equal("0|91|226", msCust(oCI, "SELECT CAST(CancelID AS nvarchar) + '|' + CAST(GroupAccount AS nvarchar) + '|' + CAST(RevenueCode AS nvarchar) FROM tdCustomers WHERE AddressID=@p0", CInt(sAddressID)))
        ' the address numbered from its number format, its contact as <address number>.1
        Dim sAddressNumber As String = msCust(oCI, "SELECT AddressNumber FROM tdAddresses WHERE AddressID=@p0", CInt(sAddressID))
        ' The address number is "A" followed by five digits.
        Assert.Matches("^A\d{5}$", sAddressNumber)
        Assert.Equal(sAddressNumber & ".1", msCust(oCI, "SELECT ContactNumber FROM tdContacts WHERE AddressID=@p0", CInt(sAddressID)))
        Assert.NotEmpty(gasMails(sMails))
        ' the link works once only
        Assert.Contains("oder wurde bereits verwendet", gsRunPage(New dorrador.Web.ConfirmAboPage, "/ie50/useraccounts/register/confirmAbo.aspx", "HostingID=" & sGuid, Nothing))
    End Sub

End Class
