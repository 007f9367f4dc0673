Imports DorraDor.Sys.Main
Imports DorraDor.sys.tools
Imports DorraDor.Sys.Tools.FileFunctions
Imports DorraDor.Sys.Tools.FastString
Imports DorraDor.Sys.Data.DataMethods
Imports DorraDor.Sys.Data.DataMethods2
Imports DorraDor.Sys.Data.DataTools
Imports DorraDor.Sys.Xml
Imports DorraDor.Sys.Data
Imports DorraDor.Sys.Email
Imports DorraDor.Sys.Xml.XmlFunctions
Imports System.Security.Cryptography

Public Class DatabaseUser

#Region "class propertys"
    ''' <summary>
    ''' Login name. It is set by msCheckUserID or msCheckUserID2 during master-user creation, or by
    ''' the caller before gsAddNewDatabaseUser. It is overwritten with whatever Hosting.sCreateUser
    ''' returns when the hosting copy is made, and gsXml writes it as UserLogIn.
    ''' </summary>
    Dim msUserID As String
    ''' <summary>
    ''' Generated initials such as AB001 from gsCalcInitials. They key tsUserEditions,
    ''' tsUserDatabases, tsDatabaseUsers and the employee and resource rows, so they are what links
    ''' the login to its master data rather than the login name itself.
    ''' </summary>
    Dim msUserInitials As String
    ''' <summary>
    ''' Plain-text password. It is encrypted with gsEncryptString only when it is written to tsUsers
    ''' or tsUserAccountData; the plain value goes into the mail bodies and into gsXml.
    ''' </summary>
    Dim msPWD As String
    Dim msAddrTitle As String
    Dim msFirstName As String
    Dim msLastName As String
    ''' <summary>
    ''' Newsletter flag. It is written to SQL and XML through CInt, so True becomes -1 and False
    ''' becomes 0.
    ''' </summary>
    Dim mbNewsletter As Boolean
    ''' <summary>
    ''' Decides whether an HTML line break is appended to the salutation before the mail body is
    ''' built. gsAddNewDatabaseUser forces it to True.
    ''' </summary>
    Dim mbNewsHTMLFormat As Boolean
    ''' <summary>
    ''' Language code. The master-user path always sets D, and gsAddNewDatabaseUser rejects an empty
    ''' value before inserting anything.
    ''' </summary>
    Dim msUserLanguage As String
    Dim msUserPhone As String
    Dim msUserMobile As String
    Dim msUserEmail As String
    Dim msFaxNr As String
    Dim msCompany As String     ' Bezeichnung des Unternehmens
    Dim msCompany2 As String    ' Bezeichnung des 2. Unternehmens
    Dim msStreet As String      ' Straße
    Dim msPostalCode As String  ' Postleitzahl
    Dim msCity As String        ' Ort
    Dim msCompanyEmail As String
    Dim msCompanyPhone As String
    Dim msCompanyFax As String
    Dim msWebsite As String     ' Webseite
    Dim msCountry As String     ' Ländercode (DE, FR, ...)
    Dim msPhoneNr As String     ' Telefonnummer (Firma)
    ''' <summary>
    ''' Set only in gsAddNewMasterUser, from the package ID through
    ''' ToolFunctions.gsDetermineEdition. It is then written to tsUserEditions and to gsXml, and it
    ''' has no property, so callers cannot set it directly.
    ''' </summary>
    Dim msEdition As String     ' Abo-Type, SaasLight, Basic, Professional
    Dim msBank As String        ' Name der Bank
    Dim msBankNumber As String  ' Bankleitzahl
    Dim msBankAccountNumber As String   ' Kontonummer
    Dim msBankAccountOwner As String    ' Kontoinhaber
    Dim msPackageName As String
    ''' <summary>
    ''' Package ID. gsAddNewMasterUser compares it with 10 to choose the contract dates.
    ''' bCheckEdition overwrites it, through the lPackageID property, with the value stored for the
    ''' current database.
    ''' </summary>
    Dim mlPackageID As Integer
    ''' <summary>
    ''' Total seat count. bCheckEdition replaces it with MaxUserCount of the current database, and
    ''' gsCreateBody prints it in the notification table and in the plain-text welcome mail.
    ''' </summary>
    Dim mlUserCount As Integer
    ''' <summary>
    ''' bCheckEdition multiplies this seat count by three to cap how many users may hold the
    ''' package-1 edition. Together with the 3, 5 and 10 counts it also feeds gsGetPriceCalc.
    ''' </summary>
    Dim mlUserCount1 As Integer
    Dim mlUserCount3 As Integer
    Dim mlUserCount5 As Integer
    Dim mlUserCount10 As Integer
    ''' <summary>
    ''' HostingID of the tdHosting row the master user was created from. gsCreateBody reads it,
    ''' through the lHostingID property, to look up the Guid of that row.
    ''' </summary>
    Dim mlHostingID As Integer
    ''' <summary>
    ''' Price text computed by gsGetPriceCalc from the package and the four per-tier seat counts
    ''' during master-user creation.
    ''' </summary>
    Dim msPackagePrice As String

#End Region

#Region "Properties für Hosting"
    ''' <summary>
    ''' Plain pass-through properties over the fields above. gsCreateBody and the salutation code
    ''' read several of them, such as sCompany, sBank or sLastName, instead of the fields, so both
    ''' routes always see the same value.
    ''' </summary>
    Property sBank() As String
        Get
            Return msBank
        End Get
        Set(ByVal Value As String)
            msBank = Value
        End Set
    End Property
    Property sBankNumber() As String
        Get
            Return msBankNumber
        End Get
        Set(ByVal Value As String)
            msBankNumber = Value
        End Set
    End Property
    Property sBankAccountNumber() As String
        Get
            Return msBankAccountNumber
        End Get
        Set(ByVal Value As String)
            msBankAccountNumber = Value
        End Set
    End Property
    Property sBankAccountOwner() As String
        Get
            Return msBankAccountOwner
        End Get
        Set(ByVal Value As String)
            msBankAccountOwner = Value
        End Set
    End Property
    Property sPackageName() As String
        Get
            Return msPackageName
        End Get
        Set(ByVal Value As String)
            msPackageName = Value
        End Set
    End Property
    ''' <summary>
    ''' Inside the class this property is also what the bare name lPackageID refers to in
    ''' gsAddNewMasterUser and bCheckEdition, so those methods read and write mlPackageID through
    ''' it.
    ''' </summary>
    Property lPackageID() As Integer
        Get
            Return mlPackageID
        End Get
        Set(ByVal Value As Integer)
            mlPackageID = Value
        End Set
    End Property
    Property lUserCount() As Integer
        Get
            Return mlUserCount
        End Get
        Set(ByVal Value As Integer)
            mlUserCount = Value
        End Set
    End Property
    Property lUserCount1() As Integer
        Get
            Return mlUserCount1
        End Get
        Set(ByVal Value As Integer)
            mlUserCount1 = Value
        End Set
    End Property
    Property lUserCount3() As Integer
        Get
            Return mlUserCount3
        End Get
        Set(ByVal Value As Integer)
            mlUserCount3 = Value
        End Set
    End Property
    Property lUserCount5() As Integer
        Get
            Return mlUserCount5
        End Get
        Set(ByVal Value As Integer)
            mlUserCount5 = Value
        End Set
    End Property
    Property lUserCount10() As Integer
        Get
            Return mlUserCount10
        End Get
        Set(ByVal Value As Integer)
            mlUserCount10 = Value
        End Set
    End Property
    Property lHostingID() As Integer
        Get
            Return mlHostingID
        End Get
        Set(ByVal Value As Integer)
            mlHostingID = Value
        End Set
    End Property
    Property sPackagePrice() As String
        Get
            Return msPackagePrice
        End Get
        Set(ByVal Value As String)
            msPackagePrice = Value
        End Set
    End Property

    Property sCompany() As String
        Get
            Return msCompany
        End Get
        Set(ByVal Value As String)
            msCompany = Value
        End Set
    End Property
    Property sCompany2() As String
        Get
            Return msCompany2
        End Get
        Set(ByVal Value As String)
            msCompany2 = Value
        End Set
    End Property
    Property sStreet() As String
        Get
            Return msStreet
        End Get
        Set(ByVal Value As String)
            msStreet = Value
        End Set
    End Property
    Property sPostalCode() As String
        Get
            Return msPostalCode
        End Get
        Set(ByVal Value As String)
            msPostalCode = Value
        End Set
    End Property
    Property sCity() As String
        Get
            Return msCity
        End Get
        Set(ByVal Value As String)
            msCity = Value
        End Set
    End Property
    Property sCountry() As String
        Get
            Return msCountry
        End Get
        Set(ByVal Value As String)
            msCountry = Value
        End Set
    End Property
    Property sWebsite() As String
        Get
            Return msWebsite
        End Get
        Set(ByVal Value As String)
            msWebsite = Value
        End Set
    End Property

    Property sCompanyEmail() As String
        Get
            Return msCompanyEmail
        End Get
        Set(ByVal Value As String)
            msCompanyEmail = Value
        End Set
    End Property
    Property sPhoneNr() As String
        Get
            Return msPhoneNr
        End Get
        Set(ByVal Value As String)
            msPhoneNr = Value
        End Set
    End Property
    Property sFaxNr() As String
        Get
            Return msFaxNr
        End Get
        Set(ByVal Value As String)
            msFaxNr = Value
        End Set
    End Property


    ''' <summary>
    ''' Backing field for oMember. It stays Nothing until the property is first read.
    ''' </summary>
    Private moDynamic As Sys.Tools.DynamicObject
    ''' <summary>
    ''' Lazily created property bag for values without a dedicated field. Unknown child elements of
    ''' DlgParams from gbInitFromXML land here, gsAddNewMasterUser stores UserTitle, gsCreateBody
    ''' reads UserTitle and UserProfession, and gsXml writes every entry out as an element.
    ''' </summary>
    Public ReadOnly Property oMember() As Sys.Tools.DynamicObject
        Get
            If moDynamic Is Nothing Then
                moDynamic = New sys.tools.dynamicobject
            End If
            Return moDynamic
        End Get
    End Property

    Property sUserInitials() As String
        Get
            Return msUserInitials
        End Get
        Set(ByVal Value As String)
            msUserInitials = Value
        End Set
    End Property
    Property sUserID() As String
        Get
            Return msUserID
        End Get
        Set(ByVal Value As String)
            msUserID = Value
        End Set
    End Property
    Property sPWD() As String
        Get
            Return msPWD
        End Get
        Set(ByVal Value As String)
            msPWD = Value
        End Set
    End Property
    Property sUserEmail() As String
        Get
            Return msUserEmail
        End Get
        Set(ByVal Value As String)
            msUserEmail = Value
        End Set
    End Property
    Property sAddrTitle() As String
        Get
            Return msAddrTitle
        End Get
        Set(ByVal Value As String)
            msAddrTitle = Value
        End Set
    End Property
    Property sFirstName() As String
        Get
            Return msFirstName
        End Get
        Set(ByVal Value As String)
            msFirstName = Value
        End Set
    End Property
    Property sLastName() As String
        Get
            Return msLastName
        End Get
        Set(ByVal Value As String)
            msLastName = Value
        End Set
    End Property

    Property bNewsletter() As Boolean
        Get
            Return mbNewsletter
        End Get
        Set(ByVal Value As Boolean)
            mbNewsletter = Value
        End Set
    End Property
    Property bNewsHTMLFormat() As Boolean
        Get
            Return mbNewsHTMLFormat
        End Get
        Set(ByVal Value As Boolean)
            mbNewsHTMLFormat = Value
        End Set
    End Property

    Property sUserLanguage() As String
        Get
            Return msUserLanguage
        End Get
        Set(ByVal Value As String)
            msUserLanguage = Value
        End Set
    End Property
    Property sUserPhone() As String
        Get
            Return msUserPhone
        End Get
        Set(ByVal Value As String)
            msUserPhone = Value
        End Set
    End Property

    Property sUserMobile() As String
        Get
            Return msUserMobile
        End Get
        Set(ByVal Value As String)
            msUserMobile = Value
        End Set
    End Property

#End Region

#Region "Create XML string"
    ''' <summary>
    ''' Builds a DlgParams XML string with one tsUsers RECORD for sUserName and a tsUserEditions
    ''' block whose Edition is derived from the PackageID of the tdHosting row whose ContactUserName
    ''' equals sUserName. Field values are concatenated as they are, and UserLanguage,
    ''' UserNewsletter and InActive are fixed at D, 1 and 0.
    ''' </summary>
    Private Function msCreateXMLUserData(ByVal oClientInfo As ClientInfo, ByVal sDatabaseName As String, ByVal sUserName As String) As String

        Dim sXml As String
        ' The package looked up here, by contact user name rather than by HostingID, is the one
        ' the edition block is derived from.
        Dim lPackageID As Integer = glGetDBValue(oClientInfo, "PackageID", "tdHosting", "ContactUserName=" & gsStr2Sql(sUserName))
        sXml = "" _
          & "<DlgParams>" _
          & "<tsUsers>" _
          & "<RECORD>" & "<UserName>" & sUserName & "</UserName>" _
          & "<UserPWD>" & msPWD & "</UserPWD>" _
          & "<UserDesc>" & msFirstName & " " & msLastName & "</UserDesc>" _
          & "<UserEMail>" & msUserEmail & "</UserEMail>" _
          & "<UserInitials/>" _
          & "<UserLanguage>D</UserLanguage>" _
          & "<UserNewsletter>1</UserNewsletter>" _
          & "<MasterUser>" & sDatabaseName & "</MasterUser>" _
          & "<UserName1>" & msFirstName & "</UserName1>" _
          & "<UserFunction/>" _
          & "<PSANumber/>" _
          & "<PSAID/>" _
          & "<UserTelephone>" & msUserPhone & "</UserTelephone>" _
          & "<UserFax>" & msFaxNr & "</UserFax>" _
          & "<UserDivisionDesc/>" _
          & "<UserDivisionID/>" _
          & "<InActive>0</InActive>" _
          & "<UserName2>" & msLastName & "</UserName2>" _
          & "<AspDatabaseName>" & sDatabaseName & "</AspDatabaseName>" _
          & "<UserAddrTitle>" & msAddrTitle & "</UserAddrTitle>" _
          & "</RECORD></tsUsers>"

        sXml = sXml & "<tsUserEditions>" & vbCrLf
        sXml = sXml & "<UserInitials/>" & vbCrLf
        sXml = sXml & "<Edition>" & ToolFunctions.gsDetermineEdition(lPackageID) & "</Edition>" & vbCrLf
        sXml = sXml & "</tsUserEditions>" & vbCrLf

        ' When a tdHosting row matches sUserName, sXml is started again from scratch. The result
        ' then holds the DlgParams element with only the tdHosting record produced by
        ' gsRecord2Xml, and not the user and edition blocks built above.
        If gbDBExists(oClientInfo, "HostingID", "tdHosting", "ContactUserName=" & gsStr2Sql(sUserName)) Then
            Dim rs As Recordset
            sXml = "<DlgParams>" & vbCrLf _
                & "<tdHosting>" & vbCrLf
            rs = grsGetDBRecordset(oClientInfo, "*", "tdHosting", "ContactUserName=" & gsStr2Sql(sUserName))
            sXml = sXml & gsRecord2Xml(rs, True)
            ' The recordset is closed as soon as its single record has been serialised.
            rs.Close()
            sXml = sXml & "</tdHosting>" & vbCrLf
        End If

        ' Both branches reach this point with DlgParams still open, and this closes it.
        sXml = sXml _
            & "</DlgParams>" & vbCrLf

        Return sXml

    End Function


#End Region
#Region "tsUserAccounts-Funktionen"

    ''' <summary>
    ''' Creates the master user for a new hosted database from the tdHosting row lHostingID. It
    ''' returns the literal OK, or a message text when an event is vetoed, the XML mapping reports
    ''' an error, the hosting side answers with ERROR, or any exception occurs. The steps run in a
    ''' fixed order, and nothing here undoes earlier inserts, so a failure part-way leaves the rows
    ''' already written. When sUserName is empty and the hosting copy is off, the login is derived
    ''' from the company name.
    ''' </summary>
    Function gsAddNewMasterUser(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sDatabaseName As String, ByVal lHostingID As Integer, ByVal bSendConfirmationEmail As Boolean, Optional ByVal sUserName As String = "") As String
        ' Fixed at 2. In this method its only effect is that the tsUserEditions insert branch
        ' below applies; gsCreateBody receives it but ignores it, because both calls request HTML.
        Dim lUserType As Integer = 2
        Dim lUserID As Integer
        Dim lAddressID As Integer
        Dim lCustomerID As Integer
        Dim lContactID As Integer
        Dim lContractNumber As Integer
        Dim lContractVersionID As Integer
        Dim lBankDataID As Integer
        Dim lContactNumber As Integer
        Dim lLeadID As Integer
        Dim lDivisionNr As Integer
        Dim sMessage As String = ""
        Dim sError As String = ""
        Dim sSQL As String
        Dim sFields As String
        Dim sValues As String
        Dim sContractNumber As String
        Dim sContractTypeName As String
        Dim sOrderID As String
        Dim sCancelID As String
        Dim sAddheadText As String
        Dim sCustomerNumber As String
        Dim sAddressNumber As String
        Dim sContactNumber As String
        Dim sFormOfAddress As String
        Dim sContactName As String
        Dim sMarketingAttribute As String
        Dim sGroupAccount As String
        Dim sCustomerGroupName As String
        Dim sFormOfAuthority As String
        Dim sSalutation As String

        Dim sMessage1 As String = ""
        Dim sMessage2 As String = ""
        Dim sEMailBCC As String
        Dim sEMail_To As String
        Dim oClientHosting As Sys.Data.ClientInfo = Nothing
        Dim bCrossMarketingActive As Boolean = False
        Dim dtStartdate As Date
        Dim dEndDate As Date
        Dim rsUser As Sys.Data.Recordset
        Dim sUserData As String

        Try
            Dim oParams As New Sys.Tools.DynamicObject
            ' Handlers of the before event receive this instance, so they can read or change the
            ' fields before anything is written.
            oParams.Prop("DatabaseUser") = Me

            ' A new six-character password is generated on every call, replacing any value set on
            ' sPWD beforehand. The six-parameter overload keeps a caller-supplied password
            ' instead.
            Me.msPWD = Sys.Tools.BasicFunctions.gsCreatePassword(6)

            Dim sLowerTitle As String
            Dim sTheTitle As String

            ' A handler returning False cancels the whole registration before any row is written.
            ' Its message is queued in oErrors and also returned.
            If Not gbRaiseBeforeEventObject(oClientInfo, "DatabaseUser", "AddNewMasterUser", "", oParams, sMessage) Then
                oClientInfo.oErrors.bAdd(0, sMessage)
                Return sMessage
            End If

            ' The hosting row supplies every contact, company, bank and package value copied
            ' below.
            Dim rsData As Recordset = grsGetDBRecordset(oClientInfo, "*", "tdHosting", "HostingID=" & gsCStr(lHostingID))
            ' SaaSStoreUserInside decides whether the user is also created in the separate hosting
            ' database. The setting is read from the application database and counts as False when
            ' it is missing.
            bCrossMarketingActive = gbGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSStoreUserInside'", False, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            If bCrossMarketingActive Then
                sEMailBCC = ""
                ' Opens a logged-in session to the hosting database. It is logged off in the
                ' Finally block near the end, right after Hosting.sCreateUser.
                oClientHosting = moCreateClientInfo(msGetAppName(oClientInfo))

                Hosting.bCheckUserName(oClientHosting, sUserName)
                ' msCheckUserID2 appends or increments a trailing digit until the name is free in
                ' the local tsUsers; for example, a taken mueller becomes mueller1.
                msUserID = msCheckUserID2(oClientInfo, sUserName)
            Else
                ' Without a requested name, the login is Admin_ followed by the company Name1
                ' after sTrimALL. msCheckUserID then numbers it as Admin_X, Admin1_X, Admin2_X and
                ' so on until it is free.
                If sUserName = "" Then
                    Me.msUserID = "Admin_" & ToolFunctions.sTrimALL(rsData.Fields("Name1").sValue)
                    Me.msUserID = msCheckUserID(oClientInfo, Me.msUserID)
                Else
                    msUserID = msCheckUserID2(oClientInfo, sUserName)
                End If

            End If

            ' Master users are always created with language D and with the newsletter on, whatever
            ' the fields held before.
            msUserLanguage = "D"
            msAddrTitle = rsData.Fields("ContactAddrTitle").sValue
            msFirstName = rsData.Fields("ContactFirstName").sValue
            msLastName = rsData.Fields("ContactLastName").sValue
            msUserPhone = rsData.Fields("ContactPhoneNr").sValue
            msUserMobile = rsData.Fields("ContactMobilePhone").sValue
            msUserEmail = rsData.Fields("ContactEMail").sValue
            ' The initials are computed before any insert, because tsUsers, tsUserDatabases and
            ' tsUserEditions all store them and gsCalcInitials numbers them against existing
            ' tsUsers rows.
            msUserInitials = gsCalcInitials(oClientInfo, msFirstName, msLastName)
            mbNewsletter = True
            ' The edition text and the package name are both derived from PackageID through
            ' ToolFunctions, so changing that mapping changes what lands in tsUserEditions and in
            ' the contract description.
            msEdition = ToolFunctions.gsDetermineEdition(rsData.Fields("PackageID").lValue)

            msBank = rsData.Fields("Bank").sValue
            msBankNumber = rsData.Fields("BankNumber").sValue
            msBankAccountNumber = rsData.Fields("BankAccountNumber").sValue
            msBankAccountOwner = rsData.Fields("BankAccountOwner").sValue

            msCompany = rsData.Fields("Name1").sValue
            msCompany2 = rsData.Fields("Name2").sValue
            msStreet = rsData.Fields("Street").sValue
            msPostalCode = rsData.Fields("PostalCode").sValue
            msCity = rsData.Fields("City").sValue
            msPhoneNr = rsData.Fields("PhoneNr").sValue
            msFaxNr = rsData.Fields("FaxNr").sValue
            msWebsite = rsData.Fields("WebSite").sValue
            msCompanyEmail = rsData.Fields("Email").sValue
            msPackageName = ToolFunctions.gsGetPackageName(rsData.Fields("PackageID").lValue)
            mlPackageID = rsData.Fields("PackageID").lValue
            mlUserCount = rsData.Fields("UserCount").lValue
            mlUserCount1 = rsData.Fields("UserCount1").lValue
            mlUserCount3 = rsData.Fields("UserCount3").lValue
            mlUserCount5 = rsData.Fields("UserCount5").lValue
            mlUserCount10 = rsData.Fields("UserCount10").lValue
            ' PortalID is kept only for the tdAddresses row written further down.
            Dim sPortalID As String = rsData.Fields("PortalID").sValue

            mlHostingID = lHostingID
            ' The price is computed from the package and the four per-tier seat counts assigned
            ' just above, so those assignments must stay before this line.
            msPackagePrice = ToolFunctions.gsGetPriceCalc(rsData.Fields("PackageID").lValue, mlUserCount1, mlUserCount3, mlUserCount5, mlUserCount10, True)
            ' The hosting row is closed once it has been copied; nothing later reads rsData.
            rsData.Close()

            ' Benutzerdaten in tsUsers erstellen.
            sFields = "UserName,UserPWD,UserDesc,UserInitials,UserEMail,UserLanguage,UserNewsletter,MasterUser,AspDatabaseName,UserAddrTitle,UserName1,UserName2"
            ' The password column receives the encrypted form, while msPWD keeps the plain text
            ' for the mails. MasterUser and AspDatabaseName both receive the database name, and
            ' CInt(True) writes -1 for the newsletter flag.
            sValues = gsStr2Sql(msUserID) & "," _
                   & gsStr2Sql(gsEncryptString(msPWD)) & "," _
                   & gsStr2Sql(msFirstName & " " & msLastName) & "," _
                   & gsStr2Sql(msUserInitials) & "," _
                   & gsStr2Sql(msUserEmail) & "," _
                   & gsStr2Sql(msUserLanguage) & "," _
                   & CInt(mbNewsletter) & "," _
                   & gsStr2Sql(sDatabaseName) & "," _
                   & gsStr2Sql(sDatabaseName) & "," _
                   & gsStr2Sql(msAddrTitle) & "," _
                   & gsStr2Sql(msFirstName) & "," _
                   & gsStr2Sql(msLastName)
            sSQL = "INSERT INTO tsUsers (" & sFields & ") VALUES (" & sValues & ")"
            ' wfApplication sends this insert to the application database. The master-data inserts
            ' that follow omit it and therefore use the default source of oClientInfo.
            glDBExecute(oClientInfo, sSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)


            ' Division 1 and marketing attribute Abo-A are fixed for every hosted customer
            ' address.
            lDivisionNr = 1
            sMarketingAttribute = "Abo-A"
            ' msCountry is not read from the hosting row, so unless the caller set it, it is empty
            ' here and falls back to DE before being cut to five characters.
            If msCountry = "" Then
                msCountry = "DE"
            End If


            ' Adresse in tdAddresses erstellen.
            sAddressNumber = Sys.Main.BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Addresses")
            ' The visible address number comes from the number-format service and the internal
            ' AddressID from the record-ID counter. The customer and contact rows below refer to
            ' lAddressID, and the bank row refers to lCustomerID.
            lAddressID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdAddresses")

            ' The Left() cuts match the column widths: 50 for names, street, city and matchcode,
            ' 10 for postal code, 30 for phone and fax, 255 for homepage, 80 for e-mail and 5 for
            ' country. The matchcode is company, a comma and the city; Nord and Kiel give Nord,
            ' Kiel.
            sFields = "AddressID,AddressNumber,Name1,Name2,Matchcode,Street,PostalCode,City, PhoneNr,FaxNr,Homepage,EMail,CreationDate,CreationUser,Country,DivisionNr,MarketingAttribute,PortalID"
            sValues = gsCStr(lAddressID) & "," _
                     & gsStr2Sql(sAddressNumber) & "," _
                     & gsStr2Sql(Left(msCompany, 50)) & "," _
                     & gsStr2Sql(Left(msCompany2, 50)) & "," _
                     & gsStr2Sql(Left(msCompany & ", " & msCity, 50)) & "," _
                     & gsStr2Sql(Left(msStreet, 50)) & "," _
                     & gsStr2Sql(Left(msPostalCode, 10)) & "," _
                     & gsStr2Sql(Left(msCity, 50)) & "," _
                     & gsStr2Sql(Left(msPhoneNr, 30)) & "," _
                     & gsStr2Sql(Left(msFaxNr, 30)) & "," _
                     & gsStr2Sql(Left(msWebsite, 255)) & "," _
                     & gsStr2Sql(Left(msCompanyEmail, 80)) & "," _
                     & gsDate2Sql(Date.Today) & "," _
                     & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," _
                     & gsStr2Sql(Left(msCountry, 5)) & "," _
                     & lDivisionNr & "," _
                     & gsStr2Sql(sMarketingAttribute) & "," _
                     & gsStr2Sql(sPortalID)
            sSQL = "INSERT INTO tdAddresses (" & sFields & ") VALUES (" & sValues & ")"
            glDBExecute(oClientInfo, sSQL)
            ' The first customer group found is only the default value. A HostingCustomerGroup
            ' setting, when present, overrides it.
            sCustomerGroupName = gsGetDBValue(oClientInfo, "TOP 1 CustomerGroupName", "tdCustomerGroups", "", "")
            sGroupAccount = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='HostingCustomerGroup'", sCustomerGroupName, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            ' A missing setting is logged but does not stop the registration. The customer is then
            ' inserted with an empty group, or with 0 as payment condition or price list.
            If sGroupAccount = "" Then oClientInfo.LogSysEvent("There is no HostingCustomerGroup-entry in tsSettings!")
            Dim lCondition As Integer = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSPaymentConditionID'", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            If lCondition = 0 Then oClientInfo.LogSysEvent("There is no SaaSPaymentConditionID-entry in tsSettings!")
            Dim lPriceList As Integer = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSPriceListID'", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            If lPriceList = 0 Then oClientInfo.LogSysEvent("There is no SaaSPriceListID-entry in tsSettings!")

            ' Kunden in tdCustomers erstellen.
            sCustomerNumber = Sys.Main.BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Customers")
            lCustomerID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdCustomers")

            sFields = "CustomerID,AddressID,CustomerNumber,CustomerGroup,MatchcodeAdd,CurrencyUnit,PaymentConditions,PriceListID,CreationDate,CreationUser,ReminderCondition,Taxation,CancelID,GroupAccount,RevenueCode"
            ' These constants are written into the SQL unquoted, as numbers: reminder condition 2,
            ' taxation 1, cancel ID 0, group account 91 and revenue code 226.
            Dim lReminderCondition = "2"
            Dim lTaxation = "1"
            Dim lCancelID = "0"
            Dim lGroupAccount = "91"
            Dim lRevenueCode = "226"

            ' CustomerGroup receives the setting-based group name, CurrencyUnit is always EUR, and
            ' MatchcodeAdd repeats the company-and-city matchcode of the address.
            sValues = gsCStr(lCustomerID) & "," _
                    & gsCStr(lAddressID) & "," _
                    & gsStr2Sql(sCustomerNumber) & "," _
                    & gsStr2Sql(sGroupAccount) & "," _
                    & gsStr2Sql(Left(msCompany & ", " & msCity, 50)) & "," _
                    & gsStr2Sql("EUR") & "," _
                    & lCondition & "," _
                    & lPriceList & "," _
                    & gsDate2Sql(Date.Today) & "," _
                    & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," _
                    & lReminderCondition & "," _
                    & lTaxation & "," _
                    & lCancelID & "," _
                    & lGroupAccount & "," _
                    & lRevenueCode
            sSQL = "INSERT INTO tdCustomers (" & sFields & ") VALUES (" & sValues & ")"
            glDBExecute(oClientInfo, sSQL)

            'Bankdaten in tdBankData speichern
            If msBank <> "" Or msBankNumber <> "" Then
                ' Bank data is written only when a bank name or a bank number is present. An
                ' insert failure is logged with the method name rather than aborting the
                ' registration.
                lBankDataID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdBankData")
                sFields = "BankDataID,CustomerID,Bank,BankNumber,BankAccountNumber,BankAccountOwner"
                sValues = gsCStr(lBankDataID) & "," _
                        & gsCStr(lCustomerID) & "," _
                        & gsStr2Sql(msBank) & "," _
                        & gsStr2Sql(msBankNumber) & "," _
                        & gsStr2Sql(msBankAccountNumber) & "," _
                        & gsStr2Sql(msBankAccountOwner)
                sSQL = "INSERT INTO tdBankData (" & sFields & ") VALUES (" & sValues & ")"
                Try
                    glDBExecute(oClientInfo, sSQL)
                Catch ex As Exception
                    oClientInfo.LogSysEvent("wfASPRegistration.DatabaseUser.gsAddNewMasterUser:" & ex.Message)
                End Try
            End If

            ' The address was created moments ago, so the count is normally 0 and the contact
            ' number becomes the address number followed by .1.
            lContactNumber = glGetDBCount(oClientInfo, "tdContacts", "AddressID=" & gsCStr(lAddressID))
            sContactNumber = sAddressNumber & "." & (lContactNumber + 1)
            ' The title is compared in lower case, so Herr, HERR and herr all choose the male
            ' texts. Any other title, including an empty one, gets the generic plural salutation
            ' and an empty ContactName.
            sLowerTitle = msAddrTitle.ToLower()
            If sLowerTitle = "herr" Then

                ' Both texts are translated before the name is appended, and the result is then
                ' cut to 50 characters.
                sFormOfAddress = Left(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Sehr geehrter Herr") & " " & msLastName, 50)
                sContactName = Left(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Herrn") & " " & msFirstName & " " & msLastName, 50)
            ElseIf sLowerTitle = "frau" Then

                sFormOfAddress = Left(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Sehr geehrte Frau") & " " & msLastName, 50)
                sContactName = Left(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Frau") & " " & msFirstName & " " & msLastName, 50)
            Else
                sFormOfAddress = Left(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Sehr geehrte Damen und Herren"), 50)
                sContactName = ""
            End If

            lContactID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdContacts")

            sFields = "ContactID,AddressID,ContactNumber,Matchcode,FirstName,LastName,PhoneNr,MobilePhone,FaxNr,EMail,Homepage,Street,PostalCode,City,AddrTitle,FormOfAddress,ContactName,CreationDate,CreationUser"
            ' The contact matchcode is last name, a comma and the first name, for example Berg,
            ' Anna. Unlike the address row, the contact values are not truncated.
            sValues = gsCStr(lContactID) & "," _
                    & gsCStr(lAddressID) & "," _
                    & gsStr2Sql(sContactNumber) & "," _
                    & gsStr2Sql(msLastName & ", " & msFirstName) & "," _
                    & gsStr2Sql(msFirstName) & "," _
                    & gsStr2Sql(msLastName) & "," _
                    & gsStr2Sql(msUserPhone) & "," _
                    & gsStr2Sql(msUserMobile) & "," _
                    & gsStr2Sql(msFaxNr) & "," _
                    & gsStr2Sql(msUserEmail) & "," _
                    & gsStr2Sql(msWebsite) & "," _
                    & gsStr2Sql(msStreet) & "," _
                    & gsStr2Sql(msPostalCode) & "," _
                    & gsStr2Sql(msCity) & "," _
                    & gsStr2Sql(msAddrTitle) & "," _
                    & gsStr2Sql(sFormOfAddress) & "," _
                    & gsStr2Sql(sContactName) & "," _
                    & gsDate2Sql(Date.Today) & "," _
                    & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)
            sSQL = "INSERT INTO tdContacts (" & sFields & ") VALUES (" & sValues & ")"
            glDBExecute(oClientInfo, sSQL)

            ' Vertrag in tdSalesOrderContracts erstellen.
            lContractNumber = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderContracts")
            ' The contract ID is the next tdSalesOrderContracts record ID. The same number,
            ' prefixed with SAAS, seeds the formatted contract number, which is cut to 30
            ' characters.
            sContractNumber = Left(Sys.Main.BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "SAAS" & lContractNumber, "Contracts"), 30)
            sFields = "ContractID,ContractDesc,ContractNumber,ContractTypeName,CustomerID,OrderID,CancelID,StartDate,EndDate,Active,PositionType,AddheadText,CreationDate,CreationUser,DocumentsSent,DocumentsReceived,ContractVersionID"
            ' The description joins SaaS, the package name and the company, cut to 50 characters.
            Dim sContractDesc As String = Left("SaaS " & Me.msPackageName & " - " & Me.msCompany, 50)
            ' Contract type, order, cancel, position type, head text and version all come from
            ' tsSettings, each with an empty or 0 fallback, so a system without these settings
            ' still inserts a contract row.
            sContractTypeName = Left(gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSContractTypeName'", "", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication), 10)
            sOrderID = gsCStr(glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSOrderID'", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication))
            sCancelID = gsCStr(glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSCancelID'", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication))
            Dim sPositionType As String = gsCStr(glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSPositionType'", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication))
            sAddheadText = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSAddheadText'", "", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            lContractVersionID = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSContractVersionID'", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            'Vertragsbeginn ist immer ein Monatserster
            dtStartdate = New Date(Date.Today.Year, Date.Today.Month, 1)
            ' The start is the first of the current month when today is the 1st, and otherwise the
            ' first of the following month. On day 14 of a month, for example, the start becomes
            ' day 1 of the next month.
            If Date.Today.Day <> 1 Then
                dtStartdate = DateAdd("m", 1, dtStartdate)
            End If
            ' For package 10 the start moves to today and the end is set three months later. For
            ' every other package, dEndDate keeps the default Date value it was declared with.
            If lPackageID = 10 Then
                dtStartdate = Date.Today
                dEndDate = dtStartdate.AddMonths(3)
            End If

            ' Active is written as -1, and DocumentsSent, DocumentsReceived and CreationDate all
            ' receive today's date.
            sValues = gsCStr(lContractNumber) & "," _
                    & gsStr2Sql(sContractDesc) & "," _
                    & gsStr2Sql(sContractNumber) & "," _
                    & gsStr2Sql(sContractTypeName) & "," _
                    & gsCStr(lCustomerID) & "," _
                    & sOrderID & "," _
                    & sCancelID & "," _
                    & gsDate2Sql(dtStartdate) & "," _
                    & gsDate2Sql(dEndDate) & "," _
                    & "-1" & "," _
                    & gsStr2Sql(sPositionType) & "," _
                    & gsStr2Sql(sAddheadText) & "," _
                    & gsDate2Sql(Date.Today) & "," _
                    & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," _
                    & gsDate2Sql(Date.Today) & "," _
                    & gsDate2Sql(Date.Today) & "," _
                    & lContractVersionID
            sSQL = "INSERT INTO tdSalesOrderContracts(" & sFields & ") VALUES (" & sValues & ")"
            glDBExecute(oClientInfo, sSQL)

            sEMail_To = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='Email_UserAccounts'", "abo@erp-vendor.example", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            ' tsUserDatabases links the initials, not the login name, to the database.
            glDBExecute(oClientInfo, "INSERT INTO tsUserDatabases (UserID,DatabaseName) VALUES (" & gsStr2Sql(msUserInitials) & "," & gsStr2Sql(sDatabaseName) & ")", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)

            ' gsXml serialises the fields and oMember, and the mapping file turns that XML into a
            ' column list and a value list for tsUserAccountData, overwriting sFields and sValues.
            ' A non-empty sError returns early, after the tsUsers, address, customer, contact and
            ' contract rows have already been written.
            gbBuildInsertExpression(gsXml(), oClientInfo.sAppPath & "\ie50\useraccounts\tableUserAccountData.xml", sFields, sValues, sError)
            If sError <> "" Then
                Return sError
            End If

            ' The next ID is MAX(ID)+1, read just before the insert. With an empty table the 0
            ' fallback makes it 1.
            lUserID = glGetDBValue(oClientInfo, "MAX(ID)", "tsUserAccountData", "", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication) + 1

            sSQL = "INSERT INTO tsUserAccountData(ID," & sFields & ") VALUES(" & lUserID & "," & sValues & ")"
            ' The welcome mail and the edition steps run only if the insert reports at least one
            ' affected row.
            If glDBExecute(oClientInfo, sSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication) > 0 Then

                ' UserAccountCreated=1 marks the row, which lets the notification table in
                ' gsCreateBody find the user's language. The second update replaces the password
                ' column with the encrypted form.
                glDBUpdate(oClientInfo, "tsUserAccountData", "UserAccountCreated=1", "ID=" & lUserID, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
                glDBUpdate(oClientInfo, "tsUserAccountData", "UserPwd=" & gsStr2Sql(gsEncryptString(msPWD)), "ID=" & lUserID, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)

                ' The UserTitle stored in oMember reappears as Anrede in the notification table
                ' built by gsCreateBody, and as an element in gsXml.
                sTheTitle = LCase(sAddrTitle)
                If sTheTitle = "herr" Then
                    sSalutation = "Sehr geehrter Herr"
                    oMember.Prop("UserTitle") = "Herr"
                ElseIf sTheTitle = "frau" Then
                    sSalutation = "Sehr geehrte Frau"
                    oMember.Prop("UserTitle") = "Frau"
                Else
                    sSalutation = "Sehr geehrte(r) Herr/Frau"
                    oMember.Prop("UserTitle") = "Herr/Frau"
                End If
                ' getting texts from languagefile
                sFormOfAuthority = "dorrador.com - in Zukunft sind Sie sicher"
                ' The last name is HTML-encoded because gsCreateBody inserts the salutation into
                ' the HTML body as given.
                sSalutation = gsTranslate(oClientInfo, sSalutation) & " " & msHtmlEncode(sLastName)
                sFormOfAuthority = gsTranslate(oClientInfo, sFormOfAuthority)
                If bNewsHTMLFormat Then
                    sSalutation = sSalutation & ",<BR>"
                End If

                ' lMailType 0 builds the customer welcome mail, and with bHTMLMailFormat True it
                ' uses the HTML branch.
                sMessage1 = gsCreateBody(oClientInfo, sSalutation, msUserID, msPWD, lUserType, 0, True, msPackageName)
                If bSendConfirmationEmail Then
                    gSendMail(oClientInfo, msUserEmail, sFormOfAuthority, sMessage1, True, 0)
                End If

                ' tsUserEditions is keyed by the initials. An existing row is updated to UserType
                ' 0 and the package edition; otherwise a row is inserted, and because lUserType is
                ' 2 that insert always runs when no row exists.
                If Not gbDBExists(oClientInfo, "UserName", "tsUserEditions", "UserName=" & gsStr2Sql(msUserInitials), Sys.Data.PublicEnums.wfEnumDataSources.wfApplication) Then
                    If lUserType = 2 Then
                        sFields = "UserName,UserType,Edition"
                        sValues = gsStr2Sql(msUserInitials) & ",0," & gsStr2Sql(msEdition)
                        sSQL = "INSERT INTO tsUserEditions (" & sFields & ") VALUES (" & sValues & ")"

                        glDBExecute(oClientInfo, sSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
                    End If
                Else
                    sSQL = "UserType=0,Edition=" & gsStr2Sql(msEdition)

                    glDBUpdate(oClientInfo, "tsUserEditions", sSQL, "UserName=" & gsStr2Sql(msUserInitials), Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
                End If
            End If


            ' A SaaSTransferBusinessLink value of -1 creates a lead for the hosting and address
            ' IDs and transfers it. Any other value, including a missing setting read as 0, skips
            ' this step.
            Dim lTransfer As Integer = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSTransferBusinessLink'", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            If lTransfer = -1 Then
                lLeadID = ToolFunctions.lCreateLead(oClientInfo, lHostingID, lAddressID)
                ToolFunctions.bTransferLead(oClientInfo, lLeadID, lHostingID, True)
            End If
            ' The notification mail reuses sSalutation and sFormOfAuthority. With lMailType 1,
            ' gsCreateBody produces the data table, and gSendMail sends it from the user's address
            ' to the EMail_UserAccounts setting.
            sSalutation = "Neuer Hosting-Anwender " & sCompany
            sFormOfAuthority = "Neuer Hosting-Anwender " & sCompany
            sSalutation = Sys.Main.Dictionary.gsTranslate(oClientInfo, sSalutation)
            sFormOfAuthority = gsTranslate(oClientInfo, sFormOfAuthority)
            sMessage2 = gsCreateBody(oClientInfo, sSalutation, msUserID, msPWD, lUserType, 1, True, msPackageName)
            If bSendConfirmationEmail Then
                gSendMail(oClientInfo, msUserEmail, sFormOfAuthority, sMessage2, True, 1)
            End If

            ' With the hosting copy on, the newly inserted tsUsers row is wrapped as XML and
            ' created on the hosting side. The session is logged off in Finally even if that call
            ' throws.
            If bCrossMarketingActive Then
                rsUser = grsGetDBRecordset(oClientInfo, "*", "tsUsers", "UserName=" & gsStr2Sql(msUserID), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
                sUserData = "<tsUsers>" & gsRecord2Xml(rsUser) & "</tsUsers>"
                Try
                    msUserID = Hosting.sCreateUser(oClientHosting, sUserData)
                Finally
                    ClientLogin.gbLogoff(oClientHosting)
                End Try
                ' msUserID now holds the hosting reply, so a reply starting with ERROR becomes the
                ' method's result; the rows written locally stay in place.
                If Left(msUserID, 5) = "ERROR" Then
                    Return msUserID
                End If
            End If

            ' The after event gets a new parameter object that carries only the gsXml snapshot,
            ' which at this point includes UserTitle from oMember and the hosting login.
            oParams = New Sys.Tools.DynamicObject
            oParams.Prop("DatabaseUserXML") = gsXml()

            If Not gbRaiseAfterEventObject(oClientInfo, "DatabaseUser", "AddNewMasterUser", "", oParams, sMessage) Then
                oClientInfo.oErrors.bAdd(0, sMessage)
                Return sMessage
            End If

            Return "OK"
        Catch ex As Exception
            ' Any exception becomes the return value, so every result other than OK has to be
            ' treated as an error message.
            Return ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Adds a further login to an existing database from fields set by the caller, through the
    ''' properties, gbInitFromXML or gbInitFromDatabase. It returns OK, or a translated validation
    ''' message, a mapping error, a hosting ERROR reply or an exception message. Validation runs
    ''' after the before event and before any insert, so a rejected user leaves no rows. Unlike the
    ''' master-user path it writes no customer or contract, but it creates an employee, a contact
    ''' and a resource through mCreateUserData.
    ''' </summary>
    Function gsAddNewDatabaseUser(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sDatabaseName As String, ByVal sUserEdition As String, ByVal bSendConfirmationEmail As Boolean) As String
        Dim bCrossMarketingActive As Boolean
        Dim lUserID As Integer = 0
        Dim sMessage As String = ""
        Dim sError As String = ""
        Dim sBodyText As String
        Dim sSql As String
        Dim sFields As String
        Dim sValues As String
        ' Never assigned in this method, so it stays 0 throughout and selects the insert branch
        ' for tsUserEditions below.
        Dim lUserType As Integer

        Dim sEMail_To As String
        Dim sFormOfAuthority As String
        Dim sSalutation As String

        Dim oClientSAaspero As Sys.Data.ClientInfo = Nothing
        Dim rsUser As Recordset
        Dim sUserData As String

        Try
            Dim oParams As New Sys.Tools.DynamicObject
            oParams.Prop("DatabaseUser") = Me

            ' A password set by the caller is kept; only an empty one is replaced by a generated
            ' six-character value.
            If Me.msPWD = "" Then Me.msPWD = Sys.Tools.BasicFunctions.gsCreatePassword(6)
            ' The package name used in the mail is derived from mlPackageID, overriding any
            ' PackageName element read by gbInitFromXML.
            msPackageName = ToolFunctions.gsGetPackageName(mlPackageID)
            ' Forces the HTML line break after the salutation, whatever the field held before.
            mbNewsHTMLFormat = True

            If Not gbRaiseBeforeEventObject(oClientInfo, "DatabaseUser", "AddNewDatabaseUser", "", oParams, sMessage) Then
                oClientInfo.oErrors.bAdd(0, sMessage)
                Return sMessage
            End If

            ' The checks run in this order and return the first failing message: empty name, fewer
            ' than two characters, name taken, empty language, empty e-mail, invalid e-mail. A
            ' one-letter login such as A fails at the second check.
            If msUserID = "" Then
                Return gsTranslate(oClientInfo, "Bitte geben Sie einen Benutzernamen ein.")
            End If
            If msUserID.Length < 2 Then
                Return gsTranslate(oClientInfo, "Der Benutzernamen muss mindestens 2 Zeichen lang sein!")
            End If

            bCrossMarketingActive = gbGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSStoreUserInside'", False, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            If bCrossMarketingActive Then
                ' With the hosting copy on, availability is checked in the hosting database
                ' instead of the local tsUsers. The session is logged off before returning when
                ' the name is taken.
                oClientSAaspero = moCreateClientInfo(msGetAppName(oClientInfo))

                If Hosting.bCheckUserName(oClientSAaspero, msUserID) = False Then
                    ClientLogin.gbLogoff(oClientSAaspero)
                    Return gsTranslate(oClientInfo, "Leider ist dieser Benutzername bereits vergeben. Wie bitten Sie daher, einen anderen Benutzernamen zu wählen!")
                End If
            Else
                ' Otherwise availability is checked against tsUsers in the application database,
                ' by exact login.
                If gbDBExists(oClientInfo, "UserName", "tsUsers", "UserName=" & gsStr2Sql(msUserID), Sys.Data.PublicEnums.wfEnumDataSources.wfApplication) Then
                    Return gsTranslate(oClientInfo, "Leider ist dieser Benutzername bereits vergeben. Wie bitten Sie daher, einen anderen Benutzernamen zu wählen!")
                End If
            End If

            If msUserLanguage = "" Then
                Return gsTranslate(oClientInfo, "Sie haben keine Sprache ausgewählt.")
            End If

            If msUserEmail = "" Then
                Return gsTranslate(oClientInfo, "Bitte geben Sie eine E-Mail-Adresse an.")
            End If
            If gbCheckEmailAdress(msUserEmail) = False Then
                Return gsTranslate(oClientInfo, "Sie haben keine gültige E-Mailadresse angegeben!")
            End If
            ' Initials come from the person's names when both are set, and otherwise from the
            ' first two characters of the login; login mx, for example, gives the prefix MX.
            If msFirstName <> "" And msLastName <> "" Then
                msUserInitials = gsCalcInitials(oClientInfo, msFirstName, msLastName)
            Else
                msUserInitials = gsCalcInitials(oClientInfo, Mid(msUserID, 1, 1), Mid(msUserID, 2, 1))
            End If


            ' The same tsUsers columns as for a master user, except that MasterUser is omitted and
            ' telephone and fax are added.
            sFields = "UserName,UserPWD,UserDesc,UserInitials,UserEMail,UserLanguage,UserNewsletter,AspDatabaseName,UserAddrTitle,UserName1,UserName2,UserTelephone,UserFax"

            sValues = gsStr2Sql(msUserID) & "," _
                    & gsStr2Sql(gsEncryptString(msPWD)) & "," _
                    & gsStr2Sql(msFirstName & " " & msLastName) & "," _
                    & gsStr2Sql(msUserInitials) & "," _
                    & gsStr2Sql(msUserEmail) & "," _
                    & gsStr2Sql(msUserLanguage) & "," _
                    & CInt(mbNewsletter) & "," _
                    & gsStr2Sql(sDatabaseName) & "," _
                    & gsStr2Sql(msAddrTitle) & "," _
                    & gsStr2Sql(msFirstName) & "," _
                    & gsStr2Sql(msLastName) & "," _
                    & gsStr2Sql(msUserPhone) & "," _
                    & gsStr2Sql(msFaxNr)
            sSql = "INSERT INTO tsUsers (" & sFields & ") VALUES (" & sValues & ")"
            glDBExecute(oClientInfo, sSql, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)

            sEMail_To = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='Email_UserAccounts'", "abo@erp-vendor.example", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            ' Written before the account-data mapping, so this link remains even if the mapping
            ' below returns an error.
            glDBExecute(oClientInfo, "INSERT INTO tsUserDatabases (UserID,DatabaseName) VALUES (" & gsStr2Sql(msUserInitials) & "," & gsStr2Sql(sDatabaseName) & ")", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)

            ' As for master users, gsXml and the mapping file produce the tsUserAccountData column
            ' and value lists, replacing the tsUsers lists above.
            gbBuildInsertExpression(gsXml(), oClientInfo.sAppPath & "\ie50\useraccounts\tableUserAccountData.xml", sFields, sValues, sError)
            If sError <> "" Then
                Return sError
            End If

            lUserID = glGetDBValue(oClientInfo, "MAX(ID)", "tsUserAccountData", "", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication) + 1

            sSql = "INSERT INTO tsUserAccountData(ID," & sFields & ") VALUES(" & lUserID & "," & sValues & ")"

            If glDBExecute(oClientInfo, sSql, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication) > 0 Then

                glDBUpdate(oClientInfo, "tsUserAccountData", "UserAccountCreated=1", "ID=" & lUserID, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
                glDBUpdate(oClientInfo, "tsUserAccountData", "UserPwd=" & gsStr2Sql(gsEncryptString(msPWD)), "ID=" & lUserID, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)

                ' Only an exact lower-case match of herr selects the male salutation here; every
                ' other title, including an empty one, gets the female form.
                If LCase(msAddrTitle) = "herr" Then
                    sSalutation = "Sehr geehrter Herr"
                Else
                    sSalutation = "Sehr geehrte Frau"
                End If

                sSalutation = gsTranslate(oClientInfo, sSalutation) & " " & msHtmlEncode(sLastName)
                sFormOfAuthority = gsTranslate(oClientInfo, "dorrador.com – jetzt profitieren Sie – von On Demand!")

                If bNewsHTMLFormat Then
                    sSalutation = sSalutation & ",<BR>"
                End If

                ' The password mail is built only when it will be sent, and gsCreateBodyPwdMail
                ' always gets HTML mode True.
                If bSendConfirmationEmail = True Then
                    sBodyText = gsCreateBodyPwdMail(oClientInfo, sSalutation, msUserID, msPWD, True, msPackageName)
                    gSendMail(oClientInfo, msUserEmail, sFormOfAuthority, sBodyText, True, 0)
                End If

                ' The edition row is keyed by the initials. It is inserted with sUserEdition when
                ' missing, since lUserType is 0, and otherwise updated to UserType 0 and the
                ' requested edition.
                If Not gbDBExists(oClientInfo, "UserName", "tsUserEditions", "UserName=" & gsStr2Sql(msUserInitials), Sys.Data.PublicEnums.wfEnumDataSources.wfApplication) Then
                    If lUserType = 0 Then
                        sFields = "UserName,UserType,Edition"
                        sValues = gsStr2Sql(msUserInitials) & ",0," & gsStr2Sql(sUserEdition)
                        sSql = "INSERT INTO tsUserEditions (" & sFields & ") VALUES (" & sValues & ")"
                        glDBExecute(oClientInfo, sSql, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
                    End If
                Else
                    sSql = "UserType=0,Edition=" & gsStr2Sql(sUserEdition)

                    glDBUpdate(oClientInfo, "tsUserEditions", sSql, "UserName=" & gsStr2Sql(msUserInitials), Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
                End If
            End If

            ' tsDatabaseUsers goes to the default source of oClientInfo. It stores the initials
            ' and, as UserName, the full name of the person.
            sSql = "INSERT INTO tsDatabaseUsers(UserInitials,UserName,UserType) VALUES (" _
                    & gsStr2Sql(msUserInitials) & "," _
                    & gsStr2Sql(msFirstName & " " & msLastName) _
                    & ",0)"
            glDBExecute(oClientInfo, sSql)
            ' Overwrites street, country, postal code and city with the general properties of the
            ' database before mCreateUserData runs, so the employee address and the contact get
            ' those values rather than any the caller supplied.
            Me.mbInitFromGeneralProperties(oClientInfo)
            ' Creates the address, employee, contact and resource rows for this user in the
            ' default source.
            Call Me.mCreateUserData(oClientInfo, msUserID)

            ' The hosting copy is made from the stored tsUsers row. msUserID becomes the hosting
            ' reply, and a reply starting with ERROR is returned.
            If bCrossMarketingActive Then
                rsUser = grsGetDBRecordset(oClientInfo, "*", "tsUsers", "UserName=" & gsStr2Sql(msUserID), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
                sUserData = "<tsUsers>" & gsRecord2Xml(rsUser) & "</tsUsers>"
                ' The recordset is closed before the hosting call, and the hosting session is
                ' logged off right after it.
                rsUser.Close()
                Me.msUserID = Hosting.sCreateUser(oClientSAaspero, sUserData)
                ClientLogin.gbLogoff(oClientSAaspero)
                If Left(msUserID, 5) = "ERROR" Then
                    Return msUserID
                End If
            End If

            ' The after event gets the final gsXml, which includes the general-property address
            ' values applied above.
            oParams = New Sys.Tools.DynamicObject
            oParams.Prop("DatabaseUserXML") = gsXml()

            If Not gbRaiseAfterEventObject(oClientInfo, "DatabaseUser", "AddNewDatabaseUser", "", oParams, sMessage) Then
                oClientInfo.oErrors.bAdd(0, sMessage)
                Return sMessage
            End If

            Return "OK"
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function


    ''' <summary>
    ''' Copies Street, Country, PostalCode and City from the tdGeneralProperties rows with
    ''' FiscalYear 0 and DivisionNr 0 into the address fields. Other property names are ignored, a
    ''' missing name leaves its field as it was, and when a name appears twice the later row wins.
    ''' Always returns True.
    ''' </summary>
    Private Function mbInitFromGeneralProperties(ByVal oClientInfo As Sys.Data.ClientInfo) As Boolean

        Dim rs As Sys.Data.Recordset
        rs = grsGetDBRecordset(oClientInfo, "PropertyName,PropertyValue", "tdGeneralProperties", "FiscalYear=0 AND DivisionNr=0")
        Do While Not rs.EOF
            Select Case rs("PropertyName").sValue
                Case "Street"
                    Me.msStreet = rs("PropertyValue").sValue
                Case "Country"
                    Me.msCountry = rs("PropertyValue").sValue
                Case "PostalCode"
                    Me.msPostalCode = rs("PropertyValue").sValue
                Case "City"
                    Me.msCity = rs("PropertyValue").sValue
            End Select
            rs.MoveNext()
        Loop
        rs.Close()
        Return True
    End Function

    ''' <summary>
    ''' Loads the tsUsers row for sUserName from the application database into the user fields. It
    ''' returns False, leaving the fields unchanged, when no row exists. Only the first row is read,
    ''' and columns such as Inactive, UserDesc, UserDivisionDesc and UserFunction are matched with
    ''' no assignment.
    ''' </summary>
    Function gbInitFromDatabase(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sUserName As String) As Boolean

        Dim rs As Sys.Data.Recordset
        Dim oField As Sys.Data.Field

        rs = grsGetDBRecordset(oClientInfo, "*", "tsUsers", "UserName=" & gsStr2Sql(sUserName), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
        If Not rs.EOF Then
            ' Matching is by column name, so the order in which the star query returns the columns
            ' does not matter.
            For Each oField In rs.Fields
                Select Case oField.Name
                    Case "UserName"
                        Me.msUserID = oField.sValue
                    Case "Inactive"
                    Case "UserDesc"
                    Case "UserLanguage"
                        Me.msUserLanguage = oField.sValue
                    Case "UserName1"
                        Me.msFirstName = oField.sValue
                    Case "UserName2"
                        Me.msLastName = oField.sValue
                    Case "UserEMail"
                        Me.msUserEmail = oField.sValue
                    Case "UserTelephone"
                        Me.msUserPhone = oField.sValue
                    Case "UserFax"
                        Me.msFaxNr = oField.sValue
                    Case "UserDivisionDesc"
                    Case "UserFunction"
                    Case "UserAddrTitle"
                        Me.msAddrTitle = oField.sValue
                End Select
            Next oField
        Else
            rs.Close()
            Return False
        End If

        rs.Close()
        Return True
    End Function

    ''' <summary>
    ''' Parses sXmlValues and copies the children of the DlgParams element into the fields by
    ''' element name. It returns False and logs the parser's reason when the text does not load, and
    ''' True otherwise. Children are processed in document order, so a later element overrides an
    ''' earlier one for the same field.
    ''' </summary>
    Function gbInitFromXML(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sXmlValues As String) As Boolean

        Dim oDoc As New Sys.Xml.XmlDocument
        Dim oNode As Sys.Xml.XmlNode
        Dim oElem As Sys.Xml.XmlNode
        Dim sName As String

        If Not oDoc.loadXML(sXmlValues) Then
            oClientInfo.LogSysEvent(Sys.Tools.StringFunctions.vbCrLf & "Databaseuser:gbInitFromXml " & oDoc.parseError.reason & Sys.Tools.StringFunctions.vbCrLf)
            Return False
        End If

        ' The double-slash XPath searches the whole document, so DlgParams may be the root or
        ' nested; only its direct children are read.
        oElem = oDoc.documentElement.selectSingleNode("//DlgParams")

        For Each oNode In oElem.childNodes
            sName = oNode.nodeName
            Select Case sName
                Case "UserLogIn"
                    msUserID = oNode.text
                Case "UserPWD"
                    Me.msPWD = oNode.text
                Case "UserFirstName"
                    Me.msFirstName = oNode.text
                Case "UserLastName"
                    Me.msLastName = oNode.text
                Case "UserEmail"
                    Me.msUserEmail = oNode.text
                Case "UserNewsletter"
                    ' The text is converted with glCInt before gbCBool turns it into the flag, so
                    ' numeric text such as 1 or 0 is expected here.
                    Me.mbNewsletter = DataTypeFunctions.gbCBool(DataTypeFunctions.glCInt(oNode.text))
                Case "UserHTMLFormat"
                    Me.mbNewsHTMLFormat = DataTypeFunctions.gbCBool(DataTypeFunctions.glCInt(oNode.text))
                Case "UserLanguage"
                    Me.msUserLanguage = oNode.text
                Case "UserPhone"
                    Me.msUserPhone = oNode.text
                Case "UserMobile"
                    Me.msUserMobile = oNode.text
                Case "UserAddrTitle"
                    Me.msAddrTitle = oNode.text
                Case "Company"
                    Me.msCompany = oNode.text
                Case "Company2"
                    Me.msCompany2 = oNode.text
                Case "CompanyEmail"
                    Me.msCompanyEmail = oNode.text
                Case "Street"
                    Me.msStreet = oNode.text
                Case "PostalCode"
                    Me.msPostalCode = oNode.text
                Case "City"
                    Me.msCity = oNode.text
                Case "Country"
                    Me.msCountry = oNode.text
                Case "Website"
                    Me.msWebsite = oNode.text
                Case "PhoneNr"
                    Me.msPhoneNr = oNode.text
                Case "FaxNr"
                    Me.msFaxNr = oNode.text
                Case "Bank"
                    Me.msBank = oNode.text
                Case "BankNumber"
                    Me.msBankNumber = oNode.text
                Case "BankAccountNumber"
                    Me.msBankAccountNumber = oNode.text
                Case "BankAccountOwner"
                    Me.msBankAccountOwner = oNode.text
                Case "PackageName"
                    Me.msPackageName = oNode.text
                ' PackageID sets both the ID and the derived package name, so a PackageName
                ' element later in the document overrides the derived name, while one earlier is
                ' overridden by it.
                Case "PackageID"
                    Me.mlPackageID = DataTypeFunctions.glCInt(oNode.text)
                    Me.msPackageName = ToolFunctions.gsGetPackageName(DataTypeFunctions.glCInt(oNode.text))
                Case "UserCount"
                    Me.mlUserCount = DataTypeFunctions.glCInt(oNode.text)
                ' Every unrecognised element is kept in oMember under its element name. gsXml
                ' later writes it back out, and gsCreateBody reads UserProfession from there.
                Case Else
                    oMember.Prop(sName) = oNode.text
            End Select
        Next

        Return True
    End Function
    ''' <summary>
    ''' Serialises the user as a tsUserAccountData element with one XML-encoded child per field,
    ''' followed by one child per oMember entry. The output feeds gbBuildInsertExpression,
    ''' gsCheckRequiredFields and the DatabaseUserXML parameter of the after events.
    ''' </summary>
    Function gsXml() As String
        Dim ofs As New Sys.Tools.FastString
        Dim oMemberProp As Sys.Tools.DynamicObjectProperty
        ofs.bAppend("<tsUserAccountData>" & vbCrLf)
        ofs.bAppend("<UserLogIn>" & gsXMLEncode(msUserID) & "</UserLogIn>" & vbCrLf)
        ' The password appears here in plain text; the tsUserAccountData column is overwritten
        ' with the encrypted value right after the insert.
        ofs.bAppend("<UserPWD>" & gsXMLEncode(msPWD) & "</UserPWD>" & vbCrLf)
        ofs.bAppend("<UserFirstName>" & gsXMLEncode(msFirstName) & "</UserFirstName>" & vbCrLf)
        ofs.bAppend("<UserLastName>" & gsXMLEncode(msLastName) & "</UserLastName>" & vbCrLf)
        ofs.bAppend("<UserAddrTitle>" & gsXMLEncode(msAddrTitle) & "</UserAddrTitle>" & vbCrLf)
        ofs.bAppend("<UserCompany>" & gsXMLEncode(msCompany) & "</UserCompany>" & vbCrLf)
        ofs.bAppend("<UserStreet>" & gsXMLEncode(msStreet) & "</UserStreet>" & vbCrLf)
        ofs.bAppend("<UserPostalCode>" & gsXMLEncode(msPostalCode) & "</UserPostalCode>" & vbCrLf)
        ofs.bAppend("<UserCity>" & gsXMLEncode(msCity) & "</UserCity>" & vbCrLf)
        ofs.bAppend("<UserCountry>" & gsXMLEncode(msCountry) & "</UserCountry>" & vbCrLf)
        ofs.bAppend("<UserEmail>" & gsXMLEncode(msUserEmail) & "</UserEmail>" & vbCrLf)
        ' CInt of a Boolean gives -1 for True and 0 for False, so a subscribed user is written as
        ' -1.
        ofs.bAppend("<UserNewsletter>" & CInt(mbNewsletter) & "</UserNewsletter>" & vbCrLf)
        ofs.bAppend("<UserHTMLMail>" & CInt(mbNewsHTMLFormat) & "</UserHTMLMail>" & vbCrLf)
        ofs.bAppend("<UserLanguage>" & gsXMLEncode(msUserLanguage) & "</UserLanguage>" & vbCrLf)
        ofs.bAppend("<UserWebsite>" & gsXMLEncode(msWebsite) & "</UserWebsite>" & vbCrLf)
        ' The creation date is today, formatted with the current culture's short date pattern.
        ofs.bAppend("<UserCreationDate>" & gsXMLEncode(Date.Today.ToShortDateString()) & "</UserCreationDate>" & vbCrLf)
        ofs.bAppend("<UserEdition>" & gsXMLEncode(msEdition) & "</UserEdition>" & vbCrLf)

        ' oMember names become element names without encoding, so each key must be a valid XML
        ' name. Values are converted with CStr and then encoded.
        For Each oMemberProp In Me.oMember
            ofs.bAppend("<" & oMemberProp.sName & ">" & gsXMLEncode(CStr(oMemberProp.vntValue)) & "</" & oMemberProp.sName & ">" & vbCrLf)
        Next

        ofs.bAppend("</tsUserAccountData>" & vbCrLf)
        Return ofs.sString
    End Function

    ''' <summary>
    ''' Wraps WebUtility.HtmlEncode and is Shared, so it needs no instance. It turns characters such
    ''' as less-than and ampersand into HTML entities before user text is placed into mail bodies.
    ''' </summary>
    Private Shared Function msHtmlEncode(ByVal sText As String) As String
        Return Global.System.Net.WebUtility.HtmlEncode(sText)
    End Function

    ''' <summary>
    ''' Returns the 1-based position of the last occurrence of sFind in sVal, or 0 when it is absent
    ''' or sVal is Nothing. For a.b.c and a dot, LastIndexOf gives 3 and the result is 4. With
    ''' bBinaryMode False both strings are upper-cased first, so the search ignores case.
    ''' </summary>
    Private Function InStrRev(Optional ByVal sVal As String = "", Optional ByVal sFind As String = "", Optional ByVal bBinaryMode As Boolean = True) As Integer

        If sVal Is Nothing Then
            Return 0
        Else
            If Not bBinaryMode Then
                sFind = sFind.ToUpper()
                sVal = sVal.ToUpper()
            End If
            Return sVal.LastIndexOf(sFind) + 1
        End If
    End Function

    ''' <summary>
    ''' Builds unique initials: the upper-cased first letters of the two names followed by a
    ''' three-digit number. The number is one more than the last number in the first run of
    ''' consecutive numbers that tsUsers already holds for that prefix.
    ''' </summary>
    Function gsCalcInitials(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sFirstName As String, ByVal sLastName As String) As String
        Dim sTemp As String
        Dim rs As Sys.Data.Recordset
        Dim lCount As Integer
        Dim lUserIniNumber As Integer
        Dim i As Integer

        sTemp = StringFunctions.UCase(StringFunctions.Mid(sFirstName, 1, 1)) & _
                    StringFunctions.UCase(StringFunctions.Mid(sLastName, 1, 1))

        ' Underscore is a wildcard in SQL LIKE, so a literal underscore in the prefix is bracketed
        ' to match only itself.
        Dim sTempIni As String = StringFunctions.Replace(sTemp, "_", "[_]")

        ' Each unbracketed underscore matches exactly one character, so only initials with exactly
        ' three characters after the prefix are read, sorted ascending so that gaps can be found
        ' in one pass.
        rs = grsGetDBRecordset(oClientInfo, "UserInitials", "tsUsers", "UserInitials LIKE " & gsStr2Sql(sTempIni & "___"), "", "UserInitials", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
        lCount = 0
        Do While Not rs.EOF
            ' The number after the first two characters; AB007, for example, gives 7.
            lUserIniNumber = DataTypeFunctions.glCInt(StringFunctions.Mid(rs.Fields(0).sValue, 3, StringFunctions.Len(rs.Fields(0).sValue)))
            ' The first row always sets lCount, and after that the loop stops at the first gap.
            ' With AB001, AB002 and AB004 it stops at 4 with lCount 2, so AB003 is chosen. With no
            ' rows lCount stays 0 and the result is AB001. A gap before the first number is not
            ' filled: AB003 alone yields AB004.
            If lCount <> 0 And lCount + 1 < lUserIniNumber Then
                Exit Do
            Else
                lCount = lUserIniNumber
                rs.MoveNext()
            End If
        Loop
        ' Pads the number to three digits. For 3, Len is 1 and the loop runs for i = 0 and -1,
        ' adding 00; for 12 it runs once, adding 0; for 100 or more it does not run at all.
        For i = 0 To StringFunctions.Len(CStr(lCount + 1)) - 2 Step -1
            sTemp = sTemp & "0"
        Next i

        Return sTemp & CStr(lCount + 1)
    End Function

    ''' <summary>
    ''' Looks up the initials stored for a login in the application tsUsers, returning an empty
    ''' string when none exist.
    ''' </summary>
    Function gsGetInitialsByUserName(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sLogIn As String) As String
        Return gsGetDBValue(oClientInfo, "UserInitials", "tsUsers", "UserName=" & gsStr2Sql(sLogIn), "", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
    End Function
    ''' <summary>
    ''' Reverse lookup from initials to login, which also returns an empty string when no row
    ''' matches.
    ''' </summary>
    Function gsGetUserNameByInitials(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sUserIni As String) As String
        Return gsGetDBValue(oClientInfo, "UserName", "tsUsers", "UserInitials=" & gsStr2Sql(sUserIni), "", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
    End Function

    ''' <summary>
    ''' Builds a password from initials, taken from the first two characters of the login and
    ''' numbered against tsUsers through gsCalcInitials, followed by six random upper-case letters.
    ''' </summary>
    Function gsGetPasswordbyLogIn(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sLogIn As String) As String

        Dim sTempString As String
        Dim lTempNumber As Integer
        Dim lCount As Integer
        Dim abRandom(0) As Byte

        sTempString = gsCalcInitials(oClientInfo, Mid(sLogIn, 1, 1), Mid(sLogIn, 2, 1))

        Using oRandom As RandomNumberGenerator = RandomNumberGenerator.Create()
            For lCount = 1 To 6
                oRandom.GetBytes(abRandom)
                ' GetBytes yields 0 to 255; modulo 26 maps that to 0 to 25, and adding 65 gives A
                ' to Z. Byte 200, for example, gives 18 and then S.
                lTempNumber = (abRandom(0) Mod 26) + 65
                sTempString = sTempString & Chr(lTempNumber)
            Next lCount
        End Using
        Return sTempString
    End Function

    ''' <summary>
    ''' The same scheme as gsGetPasswordbyLogIn, but the initials come from the given names.
    ''' Initials such as AB001 plus six letters give an 11-character password.
    ''' </summary>
    Function gsGetPasswordbyName(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sFirstName As String, ByVal sLastName As String) As String

        Dim sTempString As String
        Dim lTempNumber As Integer
        Dim lCount As Integer
        Dim abRandom(0) As Byte

        sTempString = gsCalcInitials(oClientInfo, sFirstName, sLastName)

        Using oRandom As RandomNumberGenerator = RandomNumberGenerator.Create()
            For lCount = 1 To 6
                oRandom.GetBytes(abRandom)
                lTempNumber = (abRandom(0) Mod 26) + 65
                sTempString = sTempString & Chr(lTempNumber)
            Next lCount
        End Using
        Return sTempString
    End Function


    ''' <summary>
    ''' Checks that each comma-separated element name in sFieldsCSV has non-empty text in the gsXml
    ''' output. It returns OK, or the empty names joined by commas. Names are split without trimming
    ''' and must be gsXml element names such as UserEmail or UserCity. An empty list, or gsXml
    ''' output that fails to load, also yields OK, because sRet stays empty.
    ''' </summary>
    Function gsCheckRequiredFields(ByVal oClientInfos As Sys.Data.ClientInfo, ByVal sFieldsCSV As String) As String

        Dim sRet As String = ""
        Dim sFields() As String
        Dim sCurrentField As String
        Dim oDoc As Sys.Xml.XmlDocument

        If sFieldsCSV <> "" Then
            sFields = sFieldsCSV.Split(","c)
            oDoc = New Sys.Xml.XmlDocument

            If oDoc.loadXML(gsXml()) Then
                For Each sCurrentField In sFields
                    ' The double-slash search looks anywhere in the document and takes the first
                    ' matching element.
                    If oDoc.selectSingleNode("//" & sCurrentField).text = "" Then
                        If sRet <> "" Then
                            sRet = sRet & ","
                        End If
                        sRet = sRet & sCurrentField
                    End If
                Next
            End If
        End If

        If sRet = "" Then
            Return "OK"
        Else
            Return sRet
        End If
    End Function

    ''' <summary>
    ''' Builds a registration mail body. lMailType 0 is the welcome mail to the user, carrying login
    ''' and password; any other value forces HTML and produces a table of the registration data for
    ''' the internal notification. The finished body passes through the CreateEmailBody after event,
    ''' whose handlers may replace it, and a vetoing handler's message becomes the return value.
    ''' </summary>
    Function gsCreateBody(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sTitle As String, ByVal sLogIn As String, ByVal sPWD As String, ByVal lUserType As Integer, ByVal lMailType As Integer, ByVal bHTMLMailFormat As Boolean, ByVal sProdName As String) As String
        Dim oParams As Sys.Tools.DynamicObject
        Dim sBody As String = ""
        Dim sIntro As String
        Dim sMessageText As String
        Dim sSAperoURL As String
        Dim sError As String = ""
        Dim sWebRootURL As String = Sys.Data.SysOptions.sWebRootName(False, oClientInfo.sAppName)
        Dim sUserParams As String = gsGetDBValue(oClientInfo, "Guid", "tdHosting", "HostingID=" & lHostingID)


        ' The contract terms are translated as one block. They are appended only in the plain-text
        ' welcome branch, for lUserType 0.
        sMessageText = "Der Vertrag wird geschlossen mit der dorrador International GmbH, Musterstraße 1," & vbCrLf _
                          & "12345 Musterstadt, vertreten durch den Geschäftsführer Max Mustermann. Er kommt zustande, wenn" & vbCrLf _
                          & "die dorrador International GmbH dem Kunden die Registrierungsbestätigung und das" & vbCrLf _
                          & "Paßwort für den Zugang zugesendet hat." & vbCrLf _
                          & vbCrLf _
                          & "Für den Vertrag gelten die Allgemeinen Nutzungsbedingungen der dorrador International GmbH" & vbCrLf _
                          & "für die Nutzung von ASP-Diensten. Diese enthalten wichtige Informationen, u.a. zu" & vbCrLf _
                          & vbCrLf _
                          & "-  den Merkmalen der zu erbringenden Dienstleistungen," & vbCrLf _
                          & "-  zur Laufzeit des Vertrages und den Kündigungsbedingungen," & vbCrLf _
                          & "-  zu den Einzelheiten der Zahlung und Erfüllung," & vbCrLf _
                          & "-  zu den sonstigen Kosten," & vbCrLf _
                          & "-  zu Gewährleistungsbedingungen" & vbCrLf _
                          & "-  und Leistungsvorbehalten" & vbCrLf _
                          & vbCrLf _
                          & "Nehmen Sie die Allgemeinen Nutzungsbedingungen daher bitte unbedingt zur Kenntnis. Sie sind" & vbCrLf _
                          & "dieser E-Mail als Anlage beigefügt." & vbCrLf _
                          & vbCrLf _
                          & "Die Anmeldung können Sie ohne Angabe von Gründen innerhalb von 2 Wochen gegenüber der " & vbCrLf _
                          & "dorrador International GmbH, Musterstraße 1, 12345 Musterstadt schriftlich" & vbCrLf _
                          & "widerrufen. Die Frist beginnt, nachdem wir Ihnen die Registrierungsbestätigung zusammen mit" & vbCrLf _
                          & "weiteren Hinweisen per E-Mail zugesandt haben. Das Widerrufsrecht erlischt, wenn wir mit der" & vbCrLf _
                          & "Ausführung der Dienstleistungen mit Ihrer Zustimmung vor Ende der Widerrufsfrist begonnen" & vbCrLf _
                          & "haben oder Sie die Ausführung selbst veranlaßt haben."

        sMessageText = gsTranslate(oClientInfo, sMessageText)

        ' Notification mails are always HTML, whatever flag the caller passed.
        If lMailType <> 0 Then
            bHTMLMailFormat = True
        End If

        If bHTMLMailFormat Then
            sBody = "<!DOCTYPE HTML PUBLIC ""-//IETF//DTD HTML//EN""><html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1""><title>Anmeldebestätigung</title></head><body>"
        End If

        If lMailType = 0 Then ' send welcome-email
            If bHTMLMailFormat Then
                ' The login link comes from the SaaSServerLink setting, with a fixed fallback when
                ' it is empty. A scheme prefix is added in front, so the setting holds host and
                ' path only.
                sSAperoURL = Sys.Main.Settings.gsGetSetting(oClientInfo, "SaaSServerLink")
                If sSAperoURL = "" Then
                    sSAperoURL = "www.erp-vendor.example/SaaS"
                End If

                sIntro = gsTranslate(oClientInfo, "herzlichen Glückwunsch zu Ihrer Entscheidung und vielen Dank, dass Sie sich für ein Abonnement von dorrador.com entschieden haben.") & "<BR><br>"

                ' Login and password are HTML-encoded in this branch, but sTitle is inserted as
                ' given, so the caller must already have encoded any user text in it.
                sBody = sBody _
                    & "<font face='arial' size='2'>" & sTitle & ",<BR><br>" _
                   & sIntro _
                   & gsTranslate(oClientInfo, "Sie können sofort beginnen, Ihr Unternehmen zu optimieren.") _
                   & gsTranslate(oClientInfo, "Melden Sie sich bitte in Zukunft immer direkt in unserem Rechenzentrum unter folgendem Link an.") & "<a href='" & "http://" & sSAperoURL & "'>" & sSAperoURL & "</a>.<br>" _
                   & "<br>" _
                   & gsTranslate(oClientInfo, "Ihre persönlichen Zugangsdaten lauten:") _
                   & "</font><BR><BR>" _
                   & "<Table><tr><td><font face='arial' size='2'>" & gsTranslate(oClientInfo, "Benutzername:") & "</font></TD><td><font face='arial' size='2'>" & msHtmlEncode(sLogIn) & "</font></td></tr>" _
                   & "<tr><td><font face='arial' size='2'>" & gsTranslate(oClientInfo, "Kennwort:") & "</font></td><td><font face='arial' size='2'>" & msHtmlEncode(sPWD) & "</font></td></tr>" _
                   & "</table><BR><HR><i>" _
                   & gsTranslate(oClientInfo, "Bitte bewahren Sie die Daten gut auf, Sie benötigen diese, um sich in unserem Rechenzentrum anzumelden.") & " " _
                   & gsTranslate(oClientInfo, "Zur Nutzung Ihrer dorrador.com wählen Sie bitte auf der Startseite 'dorrador.Start' und geben Benutzernamen und Kennwort ein!") & " " _
                   & gsTranslate(oClientInfo, "Nach der ersten Anmeldung sollten Sie Ihr Kennwort ändern, drücken Sie dazu bitte die Schaltfläche 'Benutzerdaten bearbeiten'.") _
                   & "</i><hr>" _
                   & "<BR><BR><font face='arial' size='2'>"

                sBody = sBody & "Das On-Demand-Prinzip ist mit dorrador.com zu Ihren Gunsten umgesetzt: Die Abonnementsverträge sind sehr einfach neuen Erfordernissen anzupassen. Jedes Abonnement ist über die Abo-Verwaltung in Ihrer dorrador kurzfristig sowohl über den Umfang der bezogenen Leistungen als auch über die Zahl der Nutzer skalierbar. Softwarelizenzen, die nicht mehr gebraucht werden, aber noch kosten, sollten damit endgültig der Vergangenheit angehören."

                ' This closing block is fixed text and is not passed through gsTranslate.
                sBody = sBody & "<br><br>Viel Erfolg mit Ihrem neuen Service wünscht Ihnen Ihre<br><br><b>dorrador Abo-Verwaltung</b><br><br><br>" _
                   & "Beispiel<b>Soft</b> International GmbH<br>" _
                   & "Musterstraße 1<br>" _
                   & "12345 Musterstadt<br>" _
                   & "Internet: <a href='http://www.erp-vendor.example'>www.erp-vendor.example</a><br>" _
                   & "E-Mail : <a href='mailto:abo@erp-vendor.example'>Abo@erp-vendor.example</a> <br>" _
                   & "Telefon: +49(0)00 0000 0000<br>" _
                   & "Telefax: +49(0)00 0000 0001<br>" _
                   & "</font><font face='arial' size='1'><u>Geschäftsführung:</u><br>" _
                   & "Max Mustermann<br>" _
                   & "AG Musterstadt - HR B 00000<br>" _
                   & "USt-ID: DE 000 000 000<br>" _
                   & "</font><font size='1' face='arial' color='red'>dorrador.my software</font><br>"
            Else
                ' In the plain-text branch, the $1 placeholders in the translated sentences are
                ' replaced with the product name, and login and password are inserted as given.
                If lUserType = 0 Then
                    sIntro = Replace(gsTranslate(oClientInfo, "wir bedanken uns, daß Sie sich für $1 entschieden haben."), "$1", sProdName) & vbCrLf
                Else
                    sIntro = Replace(gsTranslate(oClientInfo, "wir bedanken uns, daß Sie sich dafür entschieden haben, $1 zu nutzen."), "$1", sProdName) & vbCrLf
                    ' The seat total comes from lUserCount; a value of 5 fills the sentence with 5
                    ' accounts.
                    sIntro = sIntro & "<br>" & Replace(gsTranslate(oClientInfo, "Ihnen stehen insgesamt $1 Useraccounts zur Verfügung."), "$1", gsCStr(lUserCount)) & vbCrLf
                End If
                sBody = sBody _
               & "<font face='arial'>" & sTitle & vbCrLf _
               & sIntro _
               & gsTranslate(oClientInfo, "Hier sind Ihre Zugangsdaten:") & vbCrLf & vbCrLf _
               & gsTranslate(oClientInfo, "Benutzername:") & sLogIn & vbCrLf _
               & gsTranslate(oClientInfo, "Kennwort:") & sPWD & vbCrLf & vbCrLf _
               & Replace(gsTranslate(oClientInfo, "Bitte bewahren Sie die Daten gut auf, Sie benötigen sie, um sich bei $1 anzumelden."), "$1", sProdName) & vbCrLf _
               & Replace(gsTranslate(oClientInfo, "Um $1 zu benutzen, wählen Sie auf der Startseite 'Direkt-LogIn' und geben Sie Benutzernamen und Kennwort ein!"), "$1", sProdName) & vbCrLf _
               & gsTranslate(oClientInfo, "Nach der ersten Anmeldung sollten Sie Ihr Kennwort ändern, drücken Sie dazu den Knopf 'Benutzerdaten bearbeiten'.") & vbCrLf & vbCrLf _
               & gsTranslate(oClientInfo, "Mit freundlichen Grüßen") & vbCrLf & vbCrLf _
               & Replace(gsTranslate(oClientInfo, "Ihr $1 Team"), "$1", sProdName) & "</font>"
                If lUserType = 0 Then
                    sBody = sBody _
                       & vbCrLf & "----" & vbCrLf _
                       & gsTranslate(oClientInfo, "Es folgen die Vertragsbedingungen:") & vbCrLf & vbCrLf _
                       & sMessageText
                End If
            End If
        Else
            ' Notification table. Optional rows, such as per-tier counts above 0, a second company
            ' name, phone, fax, website, company e-mail, mobile and bank fields, appear only when
            ' set, and every text value is HTML-encoded.
            sBody = sBody & "<TABLE><TR>"
            sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Produkt:") & "&nbsp;" & msHtmlEncode(sProdName) & "</TD><TD></TD></TR>"
            sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "UserCount:") & "&nbsp;" & gsCStr(lUserCount) & "</TD><TD></TD></TR>"
            If lUserCount1 > 0 Then
                sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "UserCount1:") & "&nbsp;" & gsCStr(lUserCount1) & "</TD><TD></TD></TR>"
            End If
            If lUserCount3 > 0 Then
                sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "UserCount3:") & "&nbsp;" & gsCStr(lUserCount3) & "</TD><TD></TD></TR>"
            End If
            If lUserCount5 > 0 Then
                sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "UserCount5:") & "&nbsp;" & gsCStr(lUserCount5) & "</TD><TD></TD></TR>"
            End If
            If lUserCount10 > 0 Then
                sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "UserCount10:") & "&nbsp;" & gsCStr(lUserCount10) & "</TD><TD></TD></TR>"
            End If
            ' Server shows the web root name of the application that oClientInfo belongs to.
            sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Server:") & "&nbsp;" & msHtmlEncode(sWebRootURL) & "</TD><TD></TD></TR>"
            sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Firma:") & "&nbsp;" & msHtmlEncode(sCompany) & "</TD><TD></TD></TR>"
            If sCompany2 <> "" Then
                sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Firma2:") & "&nbsp;" & msHtmlEncode(sCompany2) & "</TD><TD></TD></TR>"
            End If
            sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Strasse:") & "&nbsp;" & msHtmlEncode(sStreet) & "</TD><TD></TD></TR>"
            sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Plz:") & "&nbsp;" & msHtmlEncode(sPostalCode) & "</TD><TD></TD></TR>"
            sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Ort:") & "&nbsp;" & msHtmlEncode(sCity) & "</TD><TD></TD></TR>"
            If sPhoneNr <> "" Then
                sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Telefon:") & "&nbsp;" & msHtmlEncode(sPhoneNr) & "</TD><TD></TD></TR>"
            End If
            If sFaxNr <> "" Then
                sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Telefax:") & "&nbsp;" & msHtmlEncode(sFaxNr) & "</TD><TD></TD></TR>"
            End If
            If sWebsite <> "" Then
                sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Webseite:") & "&nbsp;" & msHtmlEncode(sWebsite) & "</TD><TD></TD></TR>"
            End If
            If sCompanyEmail <> "" Then
                sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Firmen E-Mail:") & "&nbsp;" & msHtmlEncode(sCompanyEmail) & "</TD><TD></TD></TR>"
            End If
            sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Benutzerkennung:") & "&nbsp;" & msHtmlEncode(sLogIn) & "</TD><TD></TD></TR>"
            ' The language shown is read back from the tsUserAccountData row for this login that
            ' has UserAccountCreated=1, defaulting to D. This is why the account row is flagged
            ' before the notification is built.
            sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Sprache:") & "&nbsp;" & msHtmlEncode(gsGetDBValue(oClientInfo, "UserLanguage", "tsUserAccountData", "UserLogin=" & gsStr2Sql(sLogIn) & " AND UserAccountCreated=1", "D", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)) & "</TD><TD></TD></TR>"
            ' Anrede and Titel come from the oMember entries UserTitle, set during master-user
            ' creation, and UserProfession, which arrives only through gbInitFromXML.
            sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Anrede:") & "&nbsp;" & msHtmlEncode(oMember.sProp("UserTitle")) & "</TD><TD></TD></TR>"
            sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Titel:") & "&nbsp;" & msHtmlEncode(oMember.sProp("UserProfession")) & "</TD><TD></TD></TR>"
            sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Username:") & "&nbsp;" & msHtmlEncode(sUserID) & "</TD><TD></TD></TR>"
            sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Vorname:") & "&nbsp;" & msHtmlEncode(sFirstName) & "</TD><TD></TD></TR>"
            sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Nachname:") & "&nbsp;" & msHtmlEncode(sLastName) & "</TD><TD></TD></TR>"
            sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Telefon:") & "&nbsp;" & msHtmlEncode(sUserPhone) & "</TD><TD></TD></TR>"
            If sUserMobile <> "" Then
                sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Mobiltelefon:") & "&nbsp;" & msHtmlEncode(sUserMobile) & "</TD><TD></TD></TR>"
            End If
            sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "E-Mail:") & "&nbsp;" & msHtmlEncode(sUserEmail) & "</TD><TD></TD></TR>"
            If sBank <> "" Then
                sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Bank:") & "&nbsp;" & msHtmlEncode(sBank) & "</TD><TD></TD></TR>"
            End If
            If sBankAccountNumber <> "" Then
                sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Konto:") & "&nbsp;" & msHtmlEncode(sBankAccountNumber) & "</TD><TD></TD></TR>"
            End If
            If sBankNumber <> "" Then
                sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Bankleitzahl:") & "&nbsp;" & msHtmlEncode(sBankNumber) & "</TD><TD></TD></TR>"
            End If
            If sBankAccountOwner <> "" Then
                sBody = sBody & "<TR><TD>" & gsTranslate(oClientInfo, "Kontoinhaber:") & "&nbsp;" & msHtmlEncode(sBankAccountOwner) & "</TD><TD></TD></TR>"
            End If
            sBody = sBody & "</TABLE>"
        End If

        If bHTMLMailFormat Then
            sBody = sBody & "</body></html>"
        End If

        ' Handlers of the after event receive this instance and the body and may rewrite Body; the
        ' value read back below is what the method returns.
        oParams = New Sys.Tools.DynamicObject
        oParams.Prop("DatabaseUser") = Me
        oParams.Prop("Body") = sBody

        If Not gbRaiseAfterEventObject(oClientInfo, "DatabaseUser", "CreateEmailBody", "", oParams, sError) Then
            oClientInfo.oErrors.bAdd(0, sError)
            Return sError
        End If

        sBody = oParams.sProp("Body")
        Return sBody
    End Function

    ''' <summary>
    ''' Builds the password mail for an added user. bHTMLMailFormat chooses an HTML line break or
    ''' CRLF as separator and, in HTML mode, wraps the body in an HTML document and encodes login
    ''' and password. The CreateEmailBodyPwdMail after event may then replace the body, as in
    ''' gsCreateBody.
    ''' </summary>
    Function gsCreateBodyPwdMail(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sTitle As String, ByVal sLogIn As String, ByVal sPWD As String, ByVal bHTMLMailFormat As Boolean, ByVal sProdName As String) As String

        Dim oParams As Sys.Tools.DynamicObject
        Dim sBody As String = ""
        Dim sLineFeed As String
        Dim sError As String = ""
        Dim sWebRootURL As String = Sys.Data.SysOptions.sWebRootName(False, oClientInfo.sAppName)

        If bHTMLMailFormat Then
            sBody = "<!DOCTYPE HTML PUBLIC ""-//IETF//DTD HTML//EN""><html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1""><title>Anmeldedaten</title></head><body><font face='arial' size='2'>"
            sLineFeed = "<br>"
            sLogIn = msHtmlEncode(sLogIn)
            sPWD = msHtmlEncode(sPWD)
        Else
            sLineFeed = vbCrLf
        End If

        ' sTitle is inserted unencoded, so callers pass a salutation whose user part is already
        ' encoded, as gsAddNewDatabaseUser does.
        sBody = sBody _
            & sTitle & sLineFeed _
            & gsTranslate(oClientInfo, "Sie sind wichtig für den Erfolg Ihres Unternehmens. Und deshalb bekommen Sie jetzt ein Werkzeug an die Hand, mit dem Sie Ihre Effektivität im Tagesgeschäft deutlich steigern können. Arbeiten Sie mit dorrador erfolgreich im Team und steigern Sie gemeinsam Ihren Erfolg.") & sLineFeed & sLineFeed _
            & gsTranslate(oClientInfo, "Sie sind jetzt freigeschaltet und können sofort loslegen. Keine Installation und keine Hürde! Melden Sie sich einfach hier an: <a href='http://www.dorrador.com/SaaS'>www.dorrador.com/SaaS</a>.") & sLineFeed & sLineFeed _
            & gsTranslate(oClientInfo, "Ihre persönlichen Zugangsdaten lauten:") & sLineFeed & sLineFeed _
            & gsTranslate(oClientInfo, "Benutzername:") & sLogIn & sLineFeed _
            & gsTranslate(oClientInfo, "Kennwort:") & sPWD & sLineFeed & sLineFeed

        If bHTMLMailFormat Then
            sBody = sBody & "<hr><i>"
        End If

        ' Both texts are translated before being appended, and the links inside them are part of
        ' the translated text.
        sBody = sBody & gsTranslate(oClientInfo, "Bitte bewahren Sie die Daten gut auf, Sie benötigen sie, um sich in unserem Rechenzentrum anzumelden.") _
                & gsTranslate(oClientInfo, "Damit Sie dorrador gleich nutzen können, zeigt Ihnen ein Tutorial, wie Sie sich zum ersten Mal anmelden. Um das Tutorial zu starten, klicken Sie bitte auf folgenden Link: <A HREF='http://www.dorrador.com/inside/CustomUpload/374O357O340O370O356O369O350O364O376O357O352O354O371O366O369O376O326O364O353O327O/ErsteAnmeldung.pdf'>Wie melde ich mich zum ersten Mal an?</A>")

        If bHTMLMailFormat Then
            sBody = sBody & "</i><hr>"
        End If

        sBody = sBody & sLineFeed & sLineFeed _
                & gsTranslate(oClientInfo, "Viel Erfolg mit Ihrem Service wünscht Ihnen Ihre") & sLineFeed & sLineFeed _
                & gsTranslate(oClientInfo, "dorrador Abo-Verwaltung") & sLineFeed & sLineFeed _
                & "Beispiel<b>Soft</b> International GmbH" & sLineFeed _
                & "Musterstraße 1" & sLineFeed _
                & "12345 Musterstadt" & sLineFeed _
                & "Internet: <a href='http://www.erp-vendor.example'>www.erp-vendor.example</a>" & sLineFeed _
                & "E-Mail : <a href='mailto:abo@erp-vendor.example'>Abo@erp-vendor.example</a>" & sLineFeed _
                & "Telefon: +49(0)00 0000 0000" & sLineFeed _
                & "Telefax: +49(0)00 0000 0001</font>" & sLineFeed _
                & "<font face='arial' size='1'><u>Geschäftsführung:</u>" & sLineFeed _
                & "Max Mustermann" & sLineFeed _
                & "AG Musterstadt - HR B 00000" & sLineFeed _
                & "USt-ID: DE 000 000 000</font>" & sLineFeed _
                & "<font size='1' face='arial' color='red'>dorrador.my software</font>" & sLineFeed

        If bHTMLMailFormat Then
            sBody = sBody & "</body></html>"
        End If


        oParams = New Sys.Tools.DynamicObject
        oParams.Prop("DatabaseUser") = Me
        oParams.Prop("Body") = sBody

        If Not gbRaiseAfterEventObject(oClientInfo, "DatabaseUser", "CreateEmailBodyPwdMail", "", oParams, sError) Then
            oClientInfo.oErrors.bAdd(0, sError)
            Return sError
        End If

        sBody = oParams.sProp("Body")
        Return sBody
    End Function

    ''' <summary>
    ''' Sends one mail. lMailType 0 sends to sEmail from the EMail_Welcome setting, falling back to
    ''' EMail_Abo and then to a fixed default, with a fixed BCC. Any other type reverses the roles,
    ''' sending from sEmail to the EMail_UserAccounts setting without a BCC.
    ''' </summary>
    Sub gSendMail(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sEmail As String, ByVal sSubject As String, ByVal sBody As String, ByVal bHTMLFormat As Boolean, ByVal lMailType As Integer)

        Dim pEmailClient As New Sys.Email.EmailClient
        Dim sFrom As String
        Dim sEmailBCC As String = ""
        Dim sTo As String


        If lMailType = 0 Then

            sFrom = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='EMail_Welcome'", "", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            If sFrom = "" Then
                sFrom = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='EMail_Abo'", "abo@erp-vendor.example", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            End If

            sEmailBCC = "abo@erp-vendor.example"
            sTo = sEmail

        Else
            ' For notifications the registrant's address is the sender, and the recipient is the
            ' address configured for user accounts.
            sFrom = sEmail
            sTo = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='EMail_UserAccounts'", "abo@erp-vendor.example", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
        End If

        With pEmailClient
            If bHTMLFormat Then
                .lMailFormat = wfEnumBodyFormat.wfEMailHTMLBody
            Else
                .lMailFormat = wfEnumBodyFormat.wfEMailSimpleBody
            End If

            Dim oParams As Sys.Tools.DynamicObject = New Sys.Tools.DynamicObject
            oParams.Prop("From") = sFrom
            oParams.Prop("To") = sTo
            oParams.Prop("Subject") = sSubject
            oParams.Prop("Body") = sBody
            oParams.Prop("MailType") = lMailType
            ' The event's result is not read, so a handler can change From, To, Subject and Body,
            ' which are read back below, but cannot cancel the mail. BCC and format are not passed
            ' to it.
            gbRaiseBeforeEventObject(oClientInfo, "DatabaseUser", "SendMail", "", oParams)

            sFrom = oParams.sProp("From")
            sTo = oParams.sProp("To")
            sSubject = oParams.sProp("Subject")
            sBody = oParams.sProp("Body")


            .sFrom = sFrom
            .sTo = sTo
            .sSubject = sSubject
            .sBody = sBody
            ' Empty for notification mails, so only the welcome mail carries a BCC.
            .sBCC = sEmailBCC
            .bSend(oClientInfo)
        End With
    End Sub


    ''' <summary>
    ''' Finds a free Admin login by recursion. If the name exists in tsUsers, Admin is removed, and
    ''' a digit is inserted or incremented in front of the rest. Admin_Nord becomes Admin1_Nord and
    ''' then Admin2_Nord, and each candidate is checked again until one is free.
    ''' </summary>
    Private Function msCheckUserID(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sUserID As String) As String
        Dim sCheckedUserID As String = sUserID
        Dim lNewNumber As Integer

        If gbDBExists(oClientInfo, "UserName", "tsUsers", "UserName=" & gsStr2Sql(sUserID), Sys.Data.PublicEnums.wfEnumDataSources.wfApplication) Then
            sUserID = StringFunctions.ReplaceFirst(sUserID, "Admin", "")
            If sUserID.Substring(0, 1) = "_" Then
                sUserID = "Admin1" & sUserID
            Else
                ' Only the first character after Admin is read as the number, and it is replaced
                ' by its successor.
                lNewNumber = DataTypeFunctions.glCInt(sUserID.Substring(0, 1)) + 1
                sUserID = "Admin" + lNewNumber.ToString + sUserID.Substring(1)
            End If
            sCheckedUserID = msCheckUserID(oClientInfo, sUserID)
        End If
        Return sCheckedUserID
    End Function

    ''' <summary>
    ''' Finds a free login by recursion on the last character. A taken mueller becomes mueller1, and
    ''' a taken mueller1 becomes mueller2. Only that one digit is incremented, so mueller9 becomes
    ''' mueller10, and a taken mueller10 becomes mueller11.
    ''' </summary>
    Private Function msCheckUserID2(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sUserID As String) As String
        Dim sCheckedUserID As String = sUserID

        If gbDBExists(oClientInfo, "UserName", "tsUsers", "UserName=" & gsStr2Sql(sUserID), Sys.Data.PublicEnums.wfEnumDataSources.wfApplication) Then

            If IsNumeric(StringFunctions.Right(sUserID, 1)) Then
                Dim lNewNumber As Integer = DataTypeFunctions.glCInt(StringFunctions.Right(sUserID, 1)) + 1
                Dim sNewUserName As String = StringFunctions.Left(sUserID, StringFunctions.Len(sUserID) - 1) & lNewNumber.ToString
                sCheckedUserID = msCheckUserID2(oClientInfo, sNewUserName)
            Else
                sCheckedUserID = msCheckUserID2(oClientInfo, sUserID & "1")
            End If
        End If

        Return sCheckedUserID
    End Function

    ''' <summary>
    ''' Shared entry point for callers without an instance; it numbers a taken name the same way as
    ''' msCheckUserID2.
    ''' </summary>
    Shared Function sCheckUserName(ByVal oClientInfo As ClientInfo, ByVal sUserName As String) As String
        Return msCheckUserIDShared(oClientInfo, sUserName)
    End Function
    ''' <summary>
    ''' Shared copy of the msCheckUserID2 rule, querying tsUsers in the application database for
    ''' each candidate.
    ''' </summary>
    Private Shared Function msCheckUserIDShared(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sUserID As String) As String
        Dim sCheckedUserID As String = sUserID
        Dim lNewNumber As Integer

        If gbDBExists(oClientInfo, "UserName", "tsUsers", "UserName=" & gsStr2Sql(sUserID), Sys.Data.PublicEnums.wfEnumDataSources.wfApplication) Then
            If IsNumeric(StringFunctions.Right(sUserID, 1)) Then
                lNewNumber = DataTypeFunctions.glCInt(StringFunctions.Right(sUserID, 1)) + 1
                Dim sNewUserName As String = StringFunctions.Left(sUserID, StringFunctions.Len(sUserID) - 1) & lNewNumber.ToString
                sCheckedUserID = msCheckUserIDShared(oClientInfo, sNewUserName)
            Else
                Dim sNewUserName As String = sUserID & "1"
                sCheckedUserID = msCheckUserIDShared(oClientInfo, sNewUserName)
            End If
        End If

        Return sCheckedUserID
    End Function

    ''' <summary>
    ''' Creates the personal master data for an added user in the default source of oClientInfo: an
    ''' address named after the person, the Neuzugang employee group if it is missing, an employee
    ''' linked to the address and the initials, a contact and a resource. Nothing is created unless
    ''' a tsUsers row exists for sUserID, so this must run after the tsUsers insert.
    ''' </summary>
    Private Sub mCreateUserData(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sUserName As String)
        Dim lAddressID As Integer
        Dim lContactID As Integer
        Dim lEmployeeID As Integer
        Dim lResourceID As Integer
        Dim sAddressNumber As String
        Dim sEmployeeNumber As String
        Dim sContactNumber As String
        ' Every new employee is placed in this group, and mbCheckEmployeeGroup creates it on first
        ' use.
        Dim sEmployeeGroup As String = "Neuzugang"
        Dim sAddrTitle As String
        Dim sFormOfAddress As String
        Dim lSex As Integer
        Dim sSQL As String

        If gbDBExists(oClientInfo, "UserName", "tsUsers", "UserName=" & gsStr2Sql(sUserID), Sys.Data.PublicEnums.wfEnumDataSources.wfApplication) Then

            ' Adresse in tdAddresses erstellen.
            sAddressNumber = Sys.Main.BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Addresses")
            lAddressID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdAddresses")
            sSQL = "AddressID,AddressNumber,Name1,Name2,Matchcode,Street,PostalCode,City, PhoneNr,FaxNr,Homepage,EMail,CreationDate,CreationUser,Country"
            ' Name1 and Name2 hold first and last name, and the matchcode is last name, a comma
            ' and the first name, for example Berg, Anna. The truncation widths match those of the
            ' customer address insert.
            sSQL = "INSERT INTO tdAddresses (" & sSQL & ") VALUES (" _
                         & gsCStr(lAddressID) & "," _
                         & gsStr2Sql(sAddressNumber) & "," _
                         & gsStr2Sql(Left(Me.msFirstName, 50)) & "," _
                         & gsStr2Sql(Left(Me.msLastName, 50)) & "," _
                         & gsStr2Sql(Left(Me.msLastName & ", " & Me.msFirstName, 50)) & "," _
                         & gsStr2Sql(Left(Me.msStreet, 50)) & "," _
                         & gsStr2Sql(Left(Me.msPostalCode, 10)) & "," _
                         & gsStr2Sql(Left(Me.msCity, 50)) & "," _
                         & gsStr2Sql(Left(Me.msPhoneNr, 30)) & "," _
                         & gsStr2Sql(Left(Me.msFaxNr, 30)) & "," _
                         & gsStr2Sql(Left(Me.msWebsite, 255)) & "," _
                         & gsStr2Sql(Left(Me.msCompanyEmail, 80)) & "," _
                         & gsDate2Sql(Date.Today) & "," _
                         & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," _
                         & gsStr2Sql(Left(Me.msCountry, 5)) _
                         & ")"

            glDBExecute(oClientInfo, sSQL)

            mbCheckEmployeeGroup(oClientInfo, sEmployeeGroup)

            ' Mitarbeiter in tdEmployees erstellen.
            sEmployeeNumber = Sys.Main.BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Employees")
            lEmployeeID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdEmployees")

            ' This comparison is case-sensitive, unlike the salutation below: only exactly Herr
            ' gives Sex 1, and anything else gives 2.
            If Me.msAddrTitle = "Herr" Then
                lSex = 1
            Else
                lSex = 2
            End If
            sSQL = "EmployeeID,AddressID,EmployeeNumber,EmployeeGroup,Sex,UserAccount,CreationDate,CreationUser"
            sSQL = "INSERT INTO tdEmployees (" & sSQL & ") VALUES (" _
                         & lEmployeeID & "," _
                         & lAddressID & "," _
                         & gsStr2Sql(sEmployeeNumber) & "," _
                         & gsStr2Sql(sEmployeeGroup) & "," _
                         & lSex & "," _
                         & gsStr2Sql(Me.msUserInitials) & "," _
                         & gsDate2Sql(Date.Today) & "," _
                         & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) _
                         & ")"

            glDBExecute(oClientInfo, sSQL)

            ' Kontakt in tdContacts erstellen.
            sContactNumber = Sys.Main.BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Contacts")
            lContactID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdContacts")

            ' Here ContactName takes the translated title with the last name only, for example
            ' Herrn Berg, whereas the master-user contact also includes the first name.
            Dim sTheTitle As String = msAddrTitle.ToLower()
            If sTheTitle = "herr" Then

                sFormOfAddress = Left(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Sehr geehrter Herr") & " " & msLastName, 50)
                sAddrTitle = Left(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Herrn") & " " & msLastName, 50)
            ElseIf sTheTitle = "frau" Then

                sFormOfAddress = Left(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Sehr geehrte Frau") & " " & msLastName, 50)
                sAddrTitle = Left(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Frau") & " " & msLastName, 50)
            Else
                sFormOfAddress = Left(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Sehr geehrte Damen und Herren"), 50)
                sAddrTitle = ""
            End If

            sSQL = "ContactID,AddressID,ContactNumber,Matchcode,FirstName,LastName,EMail,FormofAddress,ContactName,Street,PostalCode,City,Country"
            ' Postal code and country go in at full length here, while the other text values are
            ' cut as in the address row.
            sSQL = "INSERT INTO tdContacts (" & sSQL & ") VALUES (" _
                     & lContactID & "," _
                     & lAddressID & "," _
                     & gsStr2Sql(sContactNumber) & "," _
                     & gsStr2Sql(Left(Me.msLastName & ", " & Me.msFirstName, 50)) & "," _
                     & gsStr2Sql(Left(Me.msFirstName, 50)) & "," _
                     & gsStr2Sql(Left(Me.msLastName, 50)) & "," _
                     & gsStr2Sql(Left(Me.msUserEmail, 80)) & "," _
                     & gsStr2Sql(sFormOfAddress) & "," _
                     & gsStr2Sql(sAddrTitle) & "," _
                     & gsStr2Sql(Left(Me.msStreet, 50)) & "," _
                     & gsStr2Sql(Me.msPostalCode) & "," _
                     & gsStr2Sql(Left(Me.msCity, 50)) & "," _
                     & gsStr2Sql(Me.msCountry) _
                     & ")"
            glDBExecute(oClientInfo, sSQL)

            ' Ressource in tdResources erstellen.
            lResourceID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdResources")
            sSQL = "ResourceID,ResourceTypeID,ResourceDesc,UserInitials"
            ' Resource type 1, with the last-name-first description and the initials that link it
            ' to the login.
            sSQL = "INSERT INTO tdResources (" & sSQL & ") VALUES (" _
                    & lResourceID & "," _
                    & "1" & "," _
                    & gsStr2Sql(Left(Me.msLastName & ", " & Me.msFirstName, 50)) & "," _
                    & gsStr2Sql(Me.msUserInitials) _
                    & ")"
            glDBExecute(oClientInfo, sSQL)

        End If
    End Sub

    ''' <summary>
    ''' Inserts the employee group, with the name also used as description, when no row of that name
    ''' exists. The function result is never assigned, so it is False, and mCreateUserData does not
    ''' read it.
    ''' </summary>
    Private Function mbCheckEmployeeGroup(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sGroupName As String) As Boolean
        Dim sSQL As String

        If Not gbDBExists(oClientInfo, "EmployeeGroupName", "tdEmployeeGroups", "EmployeeGroupName=" & gsStr2Sql(sGroupName)) Then
            sSQL = "INSERT INTO tdEmployeeGroups(EmployeeGroupName, EmployeeGroupDesc)" _
                   & " VALUES (" _
                   & gsStr2Sql(sGroupName) & "," _
                   & gsStr2Sql(sGroupName) _
                   & ")"
            glDBExecute(oClientInfo, sSQL)
        End If
    End Function
#End Region

#Region "Init Cross-Marketing"

    ''' <summary>
    ''' Reads the application name for the hosting login from the HostingAppName setting, with a
    ''' fixed default when the setting is missing.
    ''' </summary>
    Private Function msGetAppName(ByVal oClientInfo As Sys.Data.ClientInfo) As String
        Dim sAppName As String

        sAppName = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='HostingAppName'", "dorrador", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
        Return sAppName
    End Function

    ''' <summary>
    ''' Opens a session to the hosting accounts database. The database name and password come from
    ''' registry values under Options\Hosting, with a fixed database name as fallback, and the login
    ''' uses the WebShop account. A login failure is rethrown to the caller, and the callers in this
    ''' class log the returned session off with ClientLogin.gbLogoff.
    ''' </summary>
    Private Function moCreateClientInfo(ByVal sAppName As String) As Sys.Data.ClientInfo

        Dim oCloudClient As Sys.Data.ClientInfo
        ' Fixed to D, so the empty-language branch below does not run, and the session is switched
        ' to D when it starts in another language.
        Dim sClientLanguage As String = "D"
        Dim sClientID As String = ""
        Dim sAccountsDatabase As String = ""
        Dim sHostingPassword As String = ""

        Try
            Sys.Tools.RegistryFunctions.gbGetRegistryValueString("Options\Hosting", "HostingDB", sAccountsDatabase, True)
        Catch ex As Exception
            ' Any exception while reading the registry falls back to the default accounts database
            ' name, as does an empty value below.
            sAccountsDatabase = "wfUser_Hosting"
        End Try

        If sAccountsDatabase = "" Then
            sAccountsDatabase = "wfUser_Hosting"
        End If
        Sys.Tools.RegistryFunctions.gbGetRegistryValueString("Options\Hosting", "HostingPassword", sHostingPassword, True)

        Try
            oCloudClient = Sys.Main.Tools.goLoginUser("WebShop", sHostingPassword, sAccountsDatabase, sAppName, 0, Date.MinValue, 0)

            If sClientLanguage = "" Then
                sClientLanguage = oCloudClient.oClientProperties.sCurrentLanguage
            End If


            If oCloudClient.oClientProperties.sCurrentLanguage <> sClientLanguage Then
                Sys.Main.User.gbSetUserLanguage(oCloudClient, sAppName, sClientLanguage)
            End If

            sClientID = oCloudClient.sClientID

        Catch ex As Exception
            ' On failure the variable is cleared and the original exception is rethrown; Throw
            ' without an argument keeps its stack trace.
            oCloudClient = Nothing
            Throw
        End Try

        Return oCloudClient
    End Function
#End Region

    ''' <summary>
    ''' Decides whether a new user with edition sEdition fits the seat limits of the current
    ''' database, and returns False with a translated reason in sMsg otherwise. It reads PackageID,
    ''' MaxUserCount and UserCount1 from tsDatabases into the lPackageID, lUserCount and lUserCount1
    ''' properties, so it overwrites those fields of this instance.
    ''' </summary>
    Function bCheckEdition(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sEdition As String, ByRef sMsg As String) As Boolean

        Dim lWorkuserCount As Integer
        Dim sSQL As String
        Dim sAbo As String
        Dim lAboCount As Integer

        ' sAbo is the edition of package 1, whose seats are limited separately from the total.
        sAbo = ToolFunctions.gsDetermineEdition(1)

        lPackageID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PackageID", "tsDatabases", "DatabaseName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
        lUserCount = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "MaxUserCount", "tsDatabases", "DatabaseName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
        lUserCount1 = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "UserCount1", "tsDatabases", "DatabaseName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)

        sSQL = "tsUsers.AspDatabaseName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase)
        sSQL = gsClauseAnd(sSQL, "tsUsers.InActive=0")

        ' Counts the active users of the current database. sSQL is then narrowed to the package-1
        ' edition for the joined counts below.
        lWorkuserCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tsUsers", sSQL, "*", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
        sSQL = gsClauseAnd(sSQL, "tsUserEditions.Edition=" & gsStr2Sql(sAbo))

        'Maximal erlaubte Anzahl Arbeitplätze überschritten?
        If lUserCount <= lWorkuserCount Then
            ' With MaxUserCount 5 and 5 active users the check fails, since a sixth would exceed
            ' the limit. A missing tsDatabases row reads as 0 and so always fails here.
            sMsg = gsTranslate(oClientInfo, "Sie können keine weiteren Benutzer mehr anlegen.")
            Return False
        End If

        'PackageID = 1  --> kein Test notwendig!
        'lUserCount1 = 0  --> kein Test notwendig!

        'Prüfen ob X-User Plätze vorhanden sind....
        If lPackageID > 1 And lUserCount1 > 0 And sEdition = sAbo Then
            'Anzahl der User-Plätze ermitteln:
            lAboCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tsUsers INNER JOIN tsUserEditions ON tsUsers.UserInitials = dbo.tsUserEditions.UserName", sSQL, "tsUserEditions.Edition", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            ' Package-1 seats are three per UserCount1: UserCount1 2 allows 6, and with 6 already
            ' assigned a seventh is refused.
            If lAboCount >= lUserCount1 * 3 Then
                sMsg = Replace(gsTranslate(oClientInfo, "Sie können keinen weiteren Benutzer mit Abo-Umfang $1 anlegen"), "$1", ToolFunctions.gsGetPackageName(1))
                Return False
            End If
        End If
        If lPackageID > 1 And lUserCount1 > 0 And sEdition <> sAbo Then
            'Anzahl der User-Plätze ermitteln:
            lAboCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tsUsers INNER JOIN tsUserEditions ON tsUsers.UserInitials = dbo.tsUserEditions.UserName", sSQL, "tsUserEditions.Edition", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            ' Other editions may use the remaining seats. With MaxUserCount 10 and UserCount1 2, 4
            ' remain; 8 active users of whom 5 hold the package-1 edition leave 3 others, so 4 <=
            ' 3 is false and the user is allowed. With 6 active and 2 package-1 users, 4 <= 4
            ' refuses.
            If lUserCount - (lUserCount1 * 3) <= lWorkuserCount - lAboCount Then
                sMsg = Replace(gsTranslate(oClientInfo, "Sie können keinen weiteren Benutzer mit Abo-Umfang $1 anlegen"), "$1", ToolFunctions.gsGetPackageName(lPackageID))
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Variant for assigning sEdition to the existing user sUserInitials. That user is excluded
    ''' from the package-1 count, and there is no up-front check of total active users against
    ''' MaxUserCount.
    ''' </summary>
    Function bCheckEdition(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sUserInitials As String, ByVal sEdition As String, ByRef sMsg As String) As Boolean
        Dim lWorkuserCount As Integer
        Dim sSQL As String
        Dim sAbo As String
        Dim lAboCount As Integer

        sAbo = ToolFunctions.gsDetermineEdition(1)

        lPackageID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PackageID", "tsDatabases", "DatabaseName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
        lUserCount = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "MaxUserCount", "tsDatabases", "DatabaseName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
        lUserCount1 = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "UserCount1", "tsDatabases", "DatabaseName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
        sSQL = "tsUsers.AspDatabaseName=" & gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase)
        sSQL = gsClauseAnd(sSQL, "tsUsers.InActive=0")

        lWorkuserCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tsUsers", sSQL, "*", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
        sSQL = gsClauseAnd(sSQL, "tsUserEditions.Edition=" & gsStr2Sql(sAbo))
        ' Excluding the user being changed means re-assigning the package-1 edition to that user
        ' does not count its own seat against the cap.
        sSQL = gsClauseAnd(sSQL, "tsUserEditions.UserName<>" & gsStr2Sql(sUserInitials))

        If lPackageID > 1 And lUserCount1 > 0 And sEdition = sAbo Then
            'Anzahl der User-Plätze ermitteln:
            lAboCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tsUsers INNER JOIN tsUserEditions ON tsUsers.UserInitials = dbo.tsUserEditions.UserName", sSQL, "tsUserEditions.Edition", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            ' The same cap as for new users: UserCount1 times three.
            If lAboCount >= lUserCount1 * 3 Then
                sMsg = Replace(gsTranslate(oClientInfo, "Sie können keinem weiteren Benutzer den Abo-Umfang $1 zuweisen."), "$1", ToolFunctions.gsGetPackageName(1))
                Return False
            End If
        End If

        If lPackageID > 1 And lUserCount1 > 0 And sEdition <> sAbo Then
            ' For other editions only the total is checked: MaxUserCount must exceed the number of
            ' active users.
            If Not lUserCount > lWorkuserCount Then
                sMsg = Replace(gsTranslate(oClientInfo, "Sie können keinem weiteren Benutzer den Abo-Umfang $1 zuweisen."), "$1", ToolFunctions.gsGetPackageName(lPackageID))
                Return False
            End If
        End If
        Return True

    End Function


    ''' <summary>
    ''' Six-parameter variant of master-user creation. It follows the same sequence as the
    ''' five-parameter overload, but it keeps sUserPwd when one is given, updates the Edition of the
    ''' database row for package 10, always attempts the bank-data insert, and passes False instead
    ''' of True when transferring the lead.
    ''' </summary>
    Function gsAddNewMasterUser(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sDatabaseName As String, ByVal lHostingID As Integer, ByVal bSendConfirmationEmail As Boolean, ByVal sUserName As String, ByVal sUserPwd As String) As String
        Dim lUserType As Integer = 2
        Dim lUserID As Integer
        Dim lAddressID As Integer
        Dim lCustomerID As Integer
        Dim lContactID As Integer
        Dim lContractNumber As Integer
        Dim lContractVersionID As Integer
        Dim lBankDataID As Integer
        Dim lContactNumber As Integer
        Dim lLeadID As Integer
        Dim lDivisionNr As Integer
        Dim sMessage As String = ""
        Dim sError As String = ""
        Dim sSQL As String
        Dim sFields As String
        Dim sValues As String
        Dim sContractNumber As String
        Dim sContractTypeName As String
        Dim sOrderID As String
        Dim sCancelID As String
        Dim sAddheadText As String
        Dim sCustomerNumber As String
        Dim sAddressNumber As String
        Dim sContactNumber As String
        Dim sFormOfAddress As String
        Dim sContactName As String
        Dim sMarketingAttribute As String
        Dim sGroupAccount As String
        Dim sCustomerGroupName As String
        Dim sFormOfAuthority As String
        Dim sSalutation As String

        Dim sMessage1 As String = ""
        Dim sMessage2 As String = ""
        Dim sEMailBCC As String
        Dim sEMail_To As String
        Dim oClientHosting As ClientInfo = Nothing
        Dim bCrossMarketingActive As Boolean = False
        Dim dtStartdate As Date
        Dim dEndDate As Date
        Dim rsUser As Recordset
        Dim sUserData As String

        Try
            Dim oParams As New DynamicObject
            oParams.Prop("DatabaseUser") = Me

            Dim sLowerTitle As String
            Dim sTheTitle As String

            ' An empty sUserPwd falls back to a generated six-character password; any other value
            ' is used as it is and later encrypted for storage.
            If sUserPwd = "" Then
                Me.msPWD = BasicFunctions.gsCreatePassword(6)
            Else
                Me.msPWD = sUserPwd
            End If

            If Not gbRaiseBeforeEventObject(oClientInfo, "DatabaseUser", "AddNewMasterUser", "", oParams, sMessage) Then
                oClientInfo.oErrors.bAdd(0, sMessage)
                Return sMessage
            End If

            Dim rsData As Recordset = grsGetDBRecordset(oClientInfo, "*", "tdHosting", "HostingID=" & gsCStr(lHostingID))
            bCrossMarketingActive = gbGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSStoreUserInside'", False, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            If bCrossMarketingActive Then
                sEMailBCC = ""
                oClientHosting = moCreateClientInfo(msGetAppName(oClientInfo))

                Hosting.bCheckUserName(oClientHosting, sUserName)
                msUserID = msCheckUserID2(oClientInfo, sUserName)
            Else
                If sUserName = "" Then
                    ' The Admin_ path is used only when no name was passed and the hosting copy is
                    ' off; a passed name is numbered by msCheckUserID2 instead.
                    Me.msUserID = "Admin_" & ToolFunctions.sTrimALL(rsData.Fields("Name1").sValue)
                    Me.msUserID = msCheckUserID(oClientInfo, Me.msUserID)
                Else
                    msUserID = msCheckUserID2(oClientInfo, sUserName)
                End If

            End If

            msUserLanguage = "D"
            msAddrTitle = rsData.Fields("ContactAddrTitle").sValue
            msFirstName = rsData.Fields("ContactFirstName").sValue
            msLastName = rsData.Fields("ContactLastName").sValue
            msUserPhone = rsData.Fields("ContactPhoneNr").sValue
            msUserMobile = rsData.Fields("ContactMobilePhone").sValue
            msUserEmail = rsData.Fields("ContactEMail").sValue
            ' gsCalcInitials queries tsUsers, so the initials chosen here already account for
            ' users inserted by earlier registrations.
            msUserInitials = gsCalcInitials(oClientInfo, msFirstName, msLastName)
            mbNewsletter = True
            msEdition = ToolFunctions.gsDetermineEdition(rsData.Fields("PackageID").lValue)

            msBank = rsData.Fields("Bank").sValue
            msBankNumber = rsData.Fields("BankNumber").sValue
            msBankAccountNumber = rsData.Fields("BankAccountNumber").sValue
            msBankAccountOwner = rsData.Fields("BankAccountOwner").sValue

            msCompany = rsData.Fields("Name1").sValue
            msCompany2 = rsData.Fields("Name2").sValue
            msStreet = rsData.Fields("Street").sValue
            msPostalCode = rsData.Fields("PostalCode").sValue
            msCity = rsData.Fields("City").sValue
            msPhoneNr = rsData.Fields("PhoneNr").sValue
            msFaxNr = rsData.Fields("FaxNr").sValue
            msWebsite = rsData.Fields("WebSite").sValue
            msCompanyEmail = rsData.Fields("Email").sValue
            msPackageName = ToolFunctions.gsGetPackageName(rsData.Fields("PackageID").lValue)
            mlPackageID = rsData.Fields("PackageID").lValue
            mlUserCount = rsData.Fields("UserCount").lValue
            mlUserCount1 = rsData.Fields("UserCount1").lValue
            mlUserCount3 = rsData.Fields("UserCount3").lValue
            mlUserCount5 = rsData.Fields("UserCount5").lValue
            mlUserCount10 = rsData.Fields("UserCount10").lValue
            Dim sPortalID As String = rsData.Fields("PortalID").sValue

            mlHostingID = lHostingID
            msPackagePrice = ToolFunctions.gsGetPriceCalc(rsData.Fields("PackageID").lValue, mlUserCount1, mlUserCount3, mlUserCount5, mlUserCount10, True)

            ' For package 10, the Edition column of the tsDatabases row named sDatabaseName is set
            ' to the derived edition before the hosting row is closed. This update names no data
            ' source, so it goes to the default source of oClientInfo.
            If rsData.Fields("PackageID").lValue = 10 Then
                Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tsDatabases", "Edition=" & gsStr2Sql(Me.msEdition), "DatabaseName=" & gsStr2Sql(sDatabaseName))
            End If
            rsData.Close()

            ' Benutzerdaten in tsUsers erstellen.
            sFields = "UserName,UserPWD,UserDesc,UserInitials,UserEMail,UserLanguage,UserNewsletter,MasterUser,AspDatabaseName,UserAddrTitle,UserName1,UserName2"
            ' The values mirror those of the five-parameter overload; the Me. qualifier makes
            ' explicit that fields, not locals, are read.
            sValues = gsStr2Sql(msUserID) & "," _
                   & gsStr2Sql(gsEncryptString(msPWD)) & "," _
                   & gsStr2Sql(msFirstName & " " & msLastName) & "," _
                   & gsStr2Sql(Me.msUserInitials) & "," _
                   & gsStr2Sql(Me.msUserEmail) & "," _
                   & gsStr2Sql(Me.msUserLanguage) & "," _
                   & CInt(Me.mbNewsletter) & "," _
                   & gsStr2Sql(sDatabaseName) & "," _
                   & gsStr2Sql(sDatabaseName) & "," _
                   & gsStr2Sql(Me.msAddrTitle) & "," _
                   & gsStr2Sql(Me.msFirstName) & "," _
                   & gsStr2Sql(Me.msLastName)
            sSQL = "INSERT INTO tsUsers (" & sFields & ") VALUES (" & sValues & ")"
            glDBExecute(oClientInfo, sSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)

            lDivisionNr = 1
            sMarketingAttribute = "Abo-A"
            If msCountry = "" Then
                msCountry = "DE"
            End If


            ' Adresse in tdAddresses erstellen.
            sAddressNumber = Sys.Main.BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Addresses")

            lAddressID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdAddresses")

            sFields = "AddressID,AddressNumber,Name1,Name2,Matchcode,Street,PostalCode,City, PhoneNr,FaxNr,Homepage,EMail,CreationDate,CreationUser,Country,DivisionNr,MarketingAttribute,PortalID"
            sValues = gsCStr(lAddressID) & "," _
                     & gsStr2Sql(sAddressNumber) & "," _
                     & gsStr2Sql(Left(msCompany, 50)) & "," _
                     & gsStr2Sql(Left(msCompany2, 50)) & "," _
                     & gsStr2Sql(Left(msCompany & ", " & msCity, 50)) & "," _
                     & gsStr2Sql(Left(msStreet, 50)) & "," _
                     & gsStr2Sql(Left(msPostalCode, 10)) & "," _
                     & gsStr2Sql(Left(msCity, 50)) & "," _
                     & gsStr2Sql(Left(msPhoneNr, 30)) & "," _
                     & gsStr2Sql(Left(msFaxNr, 30)) & "," _
                     & gsStr2Sql(Left(msWebsite, 255)) & "," _
                     & gsStr2Sql(Left(msCompanyEmail, 80)) & "," _
                     & gsDate2Sql(Date.Today) & "," _
                     & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," _
                     & gsStr2Sql(Left(msCountry, 5)) & "," _
                     & lDivisionNr & "," _
                     & gsStr2Sql(sMarketingAttribute) & "," _
                     & gsStr2Sql(sPortalID)
            sSQL = "INSERT INTO tdAddresses (" & sFields & ") VALUES (" & sValues & ")"
            glDBExecute(oClientInfo, sSQL)
            sCustomerGroupName = gsGetDBValue(oClientInfo, "TOP 1 CustomerGroupName", "tdCustomerGroups", "", "")
            sGroupAccount = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='HostingCustomerGroup'", sCustomerGroupName, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            If sGroupAccount = "" Then oClientInfo.LogSysEvent("There is no HostingCustomerGroup-entry in tsSettings!")
            Dim lCondition As Integer = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSPaymentConditionID'", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            If lCondition = 0 Then oClientInfo.LogSysEvent("There is no SaaSPaymentConditionID-entry in tsSettings!")
            Dim lPriceList As Integer = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSPriceListID'", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            If lPriceList = 0 Then oClientInfo.LogSysEvent("There is no SaaSPriceListID-entry in tsSettings!")

            ' Kunden in tdCustomers erstellen.
            sCustomerNumber = Sys.Main.BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Customers")

            lCustomerID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdCustomers")

            sFields = "CustomerID,AddressID,CustomerNumber,CustomerGroup,MatchcodeAdd,CurrencyUnit,PaymentConditions,PriceListID,CreationDate,CreationUser,ReminderCondition,Taxation,CancelID,GroupAccount,RevenueCode"
            Dim lReminderCondition = "2"
            Dim lTaxation = "1"
            Dim lCancelID = "0"
            Dim lGroupAccount = "91"
            Dim lRevenueCode = "226"

            sValues = gsCStr(lCustomerID) & "," _
                    & gsCStr(lAddressID) & "," _
                    & gsStr2Sql(sCustomerNumber) & "," _
                    & gsStr2Sql(sGroupAccount) & "," _
                    & gsStr2Sql(Left(msCompany & ", " & msCity, 50)) & "," _
                    & gsStr2Sql("EUR") & "," _
                    & lCondition & "," _
                    & lPriceList & "," _
                    & gsDate2Sql(Date.Today) & "," _
                    & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," _
                    & lReminderCondition & "," _
                    & lTaxation & "," _
                    & lCancelID & "," _
                    & lGroupAccount & "," _
                    & lRevenueCode
            sSQL = "INSERT INTO tdCustomers (" & sFields & ") VALUES (" & sValues & ")"
            glDBExecute(oClientInfo, sSQL)

            'Bankdaten in tdBankData speichern
            lBankDataID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdBankData")
            ' Unlike the five-parameter overload there is no check for empty bank data, so a bank
            ' row is attempted for every customer even when all bank values are empty; a failure
            ' is only logged.
            sFields = "BankDataID,CustomerID,Bank,BankNumber,BankAccountNumber,BankAccountOwner"
            sValues = gsCStr(lBankDataID) & "," _
                    & gsCStr(lCustomerID) & "," _
                    & gsStr2Sql(msBank) & "," _
                    & gsStr2Sql(msBankNumber) & "," _
                    & gsStr2Sql(msBankAccountNumber) & "," _
                    & gsStr2Sql(msBankAccountOwner)
            sSQL = "INSERT INTO tdBankData (" & sFields & ") VALUES (" & sValues & ")"
            Try
                glDBExecute(oClientInfo, sSQL)
            Catch ex As Exception
                oClientInfo.LogSysEvent("wfASPRegistration.DatabaseUser.gsAddNewMasterUser:" & ex.Message)
            End Try

            lContactNumber = glGetDBCount(oClientInfo, "tdContacts", "AddressID=" & gsCStr(lAddressID))
            sContactNumber = sAddressNumber & "." & (lContactNumber + 1)
            sLowerTitle = msAddrTitle.ToLower()
            If sLowerTitle = "herr" Then

                sFormOfAddress = Left(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Sehr geehrter Herr") & " " & msLastName, 50)
                sContactName = Left(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Herrn") & " " & msFirstName & " " & msLastName, 50)
            ElseIf sLowerTitle = "frau" Then

                sFormOfAddress = Left(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Sehr geehrte Frau") & " " & msLastName, 50)
                sContactName = Left(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Frau") & " " & msFirstName & " " & msLastName, 50)
            Else
                sFormOfAddress = Left(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Sehr geehrte Damen und Herren"), 50)
                sContactName = ""
            End If

            lContactID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdContacts")

            sFields = "ContactID,AddressID,ContactNumber,Matchcode,FirstName,LastName,PhoneNr,MobilePhone,FaxNr,EMail,Homepage,Street,PostalCode,City,AddrTitle,FormOfAddress,ContactName,CreationDate,CreationUser"
            sValues = gsCStr(lContactID) & "," _
                    & gsCStr(lAddressID) & "," _
                    & gsStr2Sql(sContactNumber) & "," _
                    & gsStr2Sql(msLastName & ", " & msFirstName) & "," _
                    & gsStr2Sql(msFirstName) & "," _
                    & gsStr2Sql(msLastName) & "," _
                    & gsStr2Sql(msUserPhone) & "," _
                    & gsStr2Sql(msUserMobile) & "," _
                    & gsStr2Sql(msFaxNr) & "," _
                    & gsStr2Sql(msUserEmail) & "," _
                    & gsStr2Sql(msWebsite) & "," _
                    & gsStr2Sql(msStreet) & "," _
                    & gsStr2Sql(msPostalCode) & "," _
                    & gsStr2Sql(msCity) & "," _
                    & gsStr2Sql(msAddrTitle) & "," _
                    & gsStr2Sql(sFormOfAddress) & "," _
                    & gsStr2Sql(sContactName) & "," _
                    & gsDate2Sql(Date.Today) & "," _
                    & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)
            sSQL = "INSERT INTO tdContacts (" & sFields & ") VALUES (" & sValues & ")"
            glDBExecute(oClientInfo, sSQL)

            ' Vertrag in tdSalesOrderContracts erstellen.
            lContractNumber = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderContracts")
            sContractNumber = Left(Sys.Main.BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "SAAS" & lContractNumber, "Contracts"), 30)
            sFields = "ContractID,ContractDesc,ContractNumber,ContractTypeName,CustomerID,OrderID,CancelID,StartDate,EndDate,Active,PositionType,AddheadText,CreationDate,CreationUser,DocumentsSent,DocumentsReceived,ContractVersionID"
            Dim sContractDesc As String = Left("SaaS " & Me.msPackageName & " - " & Me.msCompany, 50)
            sContractTypeName = Left(gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSContractTypeName'", "", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication), 10)
            sOrderID = gsCStr(glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSOrderID'", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication))
            sCancelID = gsCStr(glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSCancelID'", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication))
            Dim sPositionType As String = gsCStr(glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSPositionType'", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication))
            sAddheadText = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSAddheadText'", "", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            lContractVersionID = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSContractVersionID'", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            'Vertragsbeginn ist immer ein Monatserster
            dtStartdate = New Date(Date.Today.Year, Date.Today.Month, 1)
            ' On the last day of a month, say day 31, the start still becomes day 1 of the
            ' following month, one day later; only day 1 keeps the current month.
            If Date.Today.Day <> 1 Then
                dtStartdate = DateAdd("m", 1, dtStartdate)
            End If
            ' lPackageID here is the property filled from the hosting row above, not a local
            ' variable.
            If lPackageID = 10 Then
                dtStartdate = Date.Today
                dEndDate = dtStartdate.AddMonths(3)
            End If
            sValues = gsCStr(lContractNumber) & "," _
                    & gsStr2Sql(sContractDesc) & "," _
                    & gsStr2Sql(sContractNumber) & "," _
                    & gsStr2Sql(sContractTypeName) & "," _
                    & gsCStr(lCustomerID) & "," _
                    & sOrderID & "," _
                    & sCancelID & "," _
                    & gsDate2Sql(dtStartdate) & "," _
                    & gsDate2Sql(dEndDate) & "," _
                    & "-1" & "," _
                    & gsStr2Sql(sPositionType) & "," _
                    & gsStr2Sql(sAddheadText) & "," _
                    & gsDate2Sql(Date.Today) & "," _
                    & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," _
                    & gsDate2Sql(Date.Today) & "," _
                    & gsDate2Sql(Date.Today) & "," _
                    & lContractVersionID
            sSQL = "INSERT INTO tdSalesOrderContracts(" & sFields & ") VALUES (" & sValues & ")"
            glDBExecute(oClientInfo, sSQL)

            sEMail_To = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='Email_UserAccounts'", "abo@erp-vendor.example", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            glDBExecute(oClientInfo, "INSERT INTO tsUserDatabases (UserID,DatabaseName) VALUES (" & gsStr2Sql(msUserInitials) & "," & gsStr2Sql(sDatabaseName) & ")", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)

            ' The mapping reuses sFields and sValues, so from here on they hold tsUserAccountData
            ' columns rather than contract columns.
            gbBuildInsertExpression(gsXml(), oClientInfo.sAppPath & "\ie50\useraccounts\tableUserAccountData.xml", sFields, sValues, sError)
            If sError <> "" Then
                Return sError
            End If

            lUserID = glGetDBValue(oClientInfo, "MAX(ID)", "tsUserAccountData", "", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication) + 1

            sSQL = "INSERT INTO tsUserAccountData(ID," & sFields & ") VALUES(" & lUserID & "," & sValues & ")"
            If glDBExecute(oClientInfo, sSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication) > 0 Then

                glDBUpdate(oClientInfo, "tsUserAccountData", "UserAccountCreated=1", "ID=" & lUserID, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
                glDBUpdate(oClientInfo, "tsUserAccountData", "UserPwd=" & gsStr2Sql(gsEncryptString(msPWD)), "ID=" & lUserID, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)

                ' sAddrTitle is the property over msAddrTitle, loaded from ContactAddrTitle of the
                ' hosting row.
                sTheTitle = LCase(sAddrTitle)
                If sTheTitle = "herr" Then
                    sSalutation = "Sehr geehrter Herr"
                    oMember.Prop("UserTitle") = "Herr"
                ElseIf sTheTitle = "frau" Then
                    sSalutation = "Sehr geehrte Frau"
                    oMember.Prop("UserTitle") = "Frau"
                Else
                    sSalutation = "Sehr geehrte(r) Herr/Frau"
                    oMember.Prop("UserTitle") = "Herr/Frau"
                End If
                ' getting texts from languagefile
                sFormOfAuthority = "dorrador.com - in Zukunft sind Sie sicher"
                sSalutation = gsTranslate(oClientInfo, sSalutation) & " " & msHtmlEncode(sLastName)
                sFormOfAuthority = gsTranslate(oClientInfo, sFormOfAuthority)
                If bNewsHTMLFormat Then
                    sSalutation = sSalutation & ",<BR>"
                End If

                sMessage1 = gsCreateBody(oClientInfo, sSalutation, msUserID, msPWD, lUserType, 0, True, msPackageName)
                If bSendConfirmationEmail Then
                    gSendMail(oClientInfo, msUserEmail, sFormOfAuthority, sMessage1, True, 0)
                End If

                If Not gbDBExists(oClientInfo, "UserName", "tsUserEditions", "UserName=" & gsStr2Sql(msUserInitials), Sys.Data.PublicEnums.wfEnumDataSources.wfApplication) Then
                    If lUserType = 2 Then
                        sFields = "UserName,UserType,Edition"
                        sValues = gsStr2Sql(msUserInitials) & ",0," & gsStr2Sql(msEdition)
                        sSQL = "INSERT INTO tsUserEditions (" & sFields & ") VALUES (" & sValues & ")"

                        glDBExecute(oClientInfo, sSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
                    End If
                Else
                    sSQL = "UserType=0,Edition=" & gsStr2Sql(msEdition)

                    glDBUpdate(oClientInfo, "tsUserEditions", sSQL, "UserName=" & gsStr2Sql(msUserInitials), Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
                End If
            End If


            Dim lTransfer As Integer = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSTransferBusinessLink'", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
            If lTransfer = -1 Then
                lLeadID = ToolFunctions.lCreateLead(oClientInfo, lHostingID, lAddressID)
                ' The third argument differs from the five-parameter overload, which passes True.
                ToolFunctions.bTransferLead(oClientInfo, lLeadID, lHostingID, False)
            End If
            sSalutation = "Neuer Hosting-Anwender " & sCompany
            sFormOfAuthority = "Neuer Hosting-Anwender " & sCompany
            sSalutation = Sys.Main.Dictionary.gsTranslate(oClientInfo, sSalutation)
            sFormOfAuthority = gsTranslate(oClientInfo, sFormOfAuthority)
            sMessage2 = gsCreateBody(oClientInfo, sSalutation, msUserID, msPWD, lUserType, 1, True, msPackageName)
            If bSendConfirmationEmail Then
                gSendMail(oClientInfo, msUserEmail, sFormOfAuthority, sMessage2, True, 1)
            End If


            If bCrossMarketingActive Then
                rsUser = grsGetDBRecordset(oClientInfo, "*", "tsUsers", "UserName=" & gsStr2Sql(msUserID), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfApplication)
                sUserData = "<tsUsers>" & gsRecord2Xml(rsUser) & "</tsUsers>"
                Try
                    ' msUserID is replaced by the hosting reply, which the after event then sees
                    ' through gsXml.
                    msUserID = Hosting.sCreateUser(oClientHosting, sUserData)
                Finally
                    ClientLogin.gbLogoff(oClientHosting)
                End Try
                If Left(msUserID, 5) = "ERROR" Then
                    Return msUserID
                End If
            End If

            oParams = New DynamicObject
            oParams.Prop("DatabaseUserXML") = gsXml()

            If Not gbRaiseAfterEventObject(oClientInfo, "DatabaseUser", "AddNewMasterUser", "", oParams, sMessage) Then
                oClientInfo.oErrors.bAdd(0, sMessage)
                Return sMessage
            End If

            Return "OK"
        Catch ex As Exception
            ' As in the other entry points, failures reach the caller only as the returned message
            ' text.
            Return ex.Message
        End Try

    End Function

End Class
