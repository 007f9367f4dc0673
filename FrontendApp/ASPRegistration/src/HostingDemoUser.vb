' Holds the registration data of one hosted demo user and turns it into an account on a partner
' service and a row in the local tdHostingUsers table. bCreateUserData fills the generated values
' (password, database, edition and language) and then calls bCreateUser. bCreateUser makes the
' user name unique with msCheckUserID, serializes the properties through msGetXml into one
' DlgParams XML string, and sends that string to the partner whose ID is stored in tsSettings.
' Only after that call succeeds does bSaveHostingUser parse the same XML, add initials from
' msCalcInitials and insert the tsUsers record locally. The caller must therefore set the
' properties before calling either create method.
Imports dorrador.Sys
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

Public Class HostingDemoUser
    Private msUserID As String
    Private msPWD As String
    Private msEmail As String
    Private msFirstName As String
    Private msLastName As String
    Private msStreet As String
    Private msPostalCode As String
    Private msCity As String
    Private msCountry As String
    Private mbNewsletter As Boolean
    Private mbNewsHTMLFormat As Boolean
    Private msPartnerInfo As String
    Private mlUserInterestType As UserInterestTypes
    Private msUserLanguage As String
    Private msUserPhone As String
    Private msWebsite As String
    Private msCompany As String
    Private msPosition As String
    Private msWhoPointedTo As String

    Private mlUserIndustrySectorID As Integer
    Private msUserIndustrySector As String

    Private msUserTitle As String
    ''' <summary>
    ''' Stays Nothing until oMember is first read.
    ''' </summary>
    Private moDynamic As DynamicObject
    ''' <summary>
    ''' The user does not enter these two values; bCreateUserData fills both before the account is
    ''' created.
    ''' </summary>
    Private msUserEditions As String
    Private msUserDatabase As String

    ''' <summary>
    ''' The XML carries these members as numbers, 1 or 2, in both UserType and UserInterestType.
    ''' </summary>
    Public Enum UserInterestTypes As Integer
        mlUser = 1
        mlPartner = 2
    End Enum

    Public Property sWhoPointedTo() As String
        Get
            sWhoPointedTo = msWhoPointedTo
        End Get
        Set(ByVal value As String)
            msWhoPointedTo = value
        End Set
    End Property

    Public Property sPosition() As String
        Get
            sPosition = msPosition
        End Get
        Set(ByVal value As String)
            msPosition = value
        End Set
    End Property

    Public Property sCompany() As String
        Get
            sCompany = msCompany
        End Get
        Set(ByVal value As String)
            msCompany = value
        End Set
    End Property

    Public ReadOnly Property oMember() As DynamicObject
        Get
            ' The first read creates the object, and every later read returns that same instance.
            If moDynamic Is Nothing Then
                moDynamic = New DynamicObject()
            End If
            Return moDynamic
        End Get
    End Property

    ''' <summary>
    ''' bCreateUser overwrites this with the free variant found by msCheckUserID, so after a create
    ''' call it can differ from the value the caller set.
    ''' </summary>
    Public Property sUserID() As String
        Get
            sUserID = msUserID
        End Get
        Set(ByVal value As String)
            msUserID = value
        End Set
    End Property
    ''' <summary>
    ''' Written as given into both the tsUsers and the tsUserAccountData records; bCreateUserData
    ''' replaces it with a generated value.
    ''' </summary>
    Public Property sPWD() As String
        Get
            sPWD = msPWD
        End Get
        Set(ByVal value As String)
            msPWD = value
        End Set
    End Property
    Public Property sEmail() As String
        Get
            sEmail = msEmail
        End Get
        Set(ByVal value As String)
            msEmail = value
        End Set
    End Property
    Public Property sFirstName() As String
        Get
            sFirstName = msFirstName
        End Get
        Set(ByVal value As String)
            msFirstName = value
        End Set
    End Property
    Public Property sLastName() As String
        Get
            sLastName = msLastName
        End Get
        Set(ByVal value As String)
            msLastName = value
        End Set
    End Property
    Public Property sUserTitle() As String
        Get
            sUserTitle = msUserTitle
        End Get
        Set(ByVal value As String)
            msUserTitle = value
        End Set
    End Property
    Public Property sStreet() As String
        Get
            sStreet = msStreet
        End Get
        Set(ByVal value As String)
            msStreet = value
        End Set
    End Property
    Public Property sPostalCode() As String
        Get
            sPostalCode = msPostalCode
        End Get
        Set(ByVal value As String)
            msPostalCode = value
        End Set
    End Property
    Public Property sCity() As String
        Get
            sCity = msCity
        End Get
        Set(ByVal value As String)
            msCity = value
        End Set
    End Property
    Public Property sCountry() As String
        Get
            sCountry = msCountry
        End Get
        Set(ByVal value As String)
            msCountry = value
        End Set
    End Property
    Public Property bNewsletter() As Boolean
        Get
            bNewsletter = mbNewsletter
        End Get
        Set(ByVal value As Boolean)
            mbNewsletter = value
        End Set
    End Property
    Public Property bNewsHTMLFormat() As Boolean
        Get
            bNewsHTMLFormat = mbNewsHTMLFormat
        End Get
        Set(ByVal value As Boolean)
            mbNewsHTMLFormat = value
        End Set
    End Property
    Public Property lUserInterestType() As UserInterestTypes
        Get
            lUserInterestType = mlUserInterestType
        End Get
        Set(ByVal value As UserInterestTypes)
            mlUserInterestType = value
        End Set
    End Property
    Public Property lUserIndustrySectorID() As Integer
        Get
            lUserIndustrySectorID = mlUserIndustrySectorID
        End Get
        Set(ByVal value As Integer)
            mlUserIndustrySectorID = value
        End Set
    End Property
    Public Property sUserIndustrySector() As String
        Get
            sUserIndustrySector = msUserIndustrySector
        End Get
        Set(ByVal value As String)
            msUserIndustrySector = value
        End Set
    End Property
    ''' <summary>
    ''' Used only in the tsUsers record; the tsUserAccountData record carries the fixed language D.
    ''' </summary>
    Public Property sUserLanguage() As String
        Get
            sUserLanguage = msUserLanguage
        End Get
        Set(ByVal value As String)
            msUserLanguage = value
        End Set
    End Property
    Public Property sWebsite() As String
        Get
            sWebsite = msWebsite
        End Get
        Set(ByVal value As String)
            msWebsite = value
        End Set
    End Property
    Public Property sUserPhone() As String
        Get
            sUserPhone = msUserPhone
        End Get
        Set(ByVal value As String)
            msUserPhone = value
        End Set
    End Property
    Public Property sUserEditions() As String
        Get
            sUserEditions = msUserEditions
        End Get
        Set(ByVal value As String)
            msUserEditions = value
        End Set
    End Property
    Public Property sUserDatabase() As String
        Get
            sUserDatabase = msUserDatabase
        End Get
        Set(ByVal value As String)
            msUserDatabase = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing becomes an empty string, so unset properties produce empty elements.
    ''' SecurityElement.Escape replaces &lt;, &gt;, &amp;, quotes and apostrophes with entities, so
    ''' user text cannot open or close elements in the XML that bSaveHostingUser parses later.
    ''' </summary>
    Private Shared Function msXmlEscape(ByVal sValue As String) As String
        If sValue Is Nothing Then Return ""
        Return System.Security.SecurityElement.Escape(sValue)
    End Function

    ''' <summary>
    ''' Builds the document by concatenation from four sections, each with a single RECORD: tsUsers,
    ''' tsUserEditions, tsUserDatabases and tsUserAccountData. bSaveHostingUser reads UserName,
    ''' UserName1, UserName2 and UserInitials of the tsUsers record by name, so none of those tags
    ''' can be renamed on its own.
    ''' </summary>
    Private Function msGetXml(ByVal oClientInfo As ClientInfo) As String

        Dim sXML As String

        sXML = "<DlgParams>"
        ' UserDesc joins first and last name with one space, so Anna and Berg give Anna Berg.
        ' UserInitials is left empty here and is filled later by bSaveHostingUser.
        sXML = sXML & "<tsUsers>" &
           "<RECORD>" &
           "<UserName>" & msXmlEscape(sUserID) & "</UserName>" &
           "<UserPwd>" & msXmlEscape(sPWD) & "</UserPwd>" &
           "<UserDesc>" & msXmlEscape(sFirstName) & " " & msXmlEscape(sLastName) & "</UserDesc>" &
           "<UserInitials></UserInitials>" &
           "<UserEMail>" & msXmlEscape(sEmail) & "</UserEMail>" &
           "<UserLanguage>" & msXmlEscape(sUserLanguage) & "</UserLanguage>" &
           "<UserNewsletter>" & glCInt(bNewsletter) & "</UserNewsletter>" &
           "<UserName1>" & msXmlEscape(sFirstName) & "</UserName1>" &
           "<UserFunction></UserFunction>" &
           "<PSANumber></PSANumber>" &
           "<PSAID></PSAID>" &
           "<UserTelephone>" & msXmlEscape(sUserPhone) & "</UserTelephone>" &
           "<UserFax></UserFax>" &
           "<UserDivisionDesc></UserDivisionDesc>" &
           "<UserDivision></UserDivision>" &
           "<InActive>0</InActive>" &
           "<UserName2>" & msXmlEscape(sLastName) & "</UserName2>" &
           "<AspDatabaseName></AspDatabaseName>" &
           "<UserAddrTitle>" & msXmlEscape(sUserTitle) & "</UserAddrTitle>" &
           "</RECORD>" &
           "</tsUsers>"
        ' The enum is concatenated as its number, so mlPartner gives UserType 2; UserName in this
        ' section stays empty.
        sXML = sXML & "<tsUserEditions>" &
           "<RECORD>" &
           "<UserName></UserName>" &
           "<UserType>" & lUserInterestType & "</UserType>" &
           "<Edition>" & msXmlEscape(sUserEditions) & "</Edition>" &
           "</RECORD>" &
           "</tsUserEditions>"
        sXML = sXML & "<tsUserDatabases>" &
           "<RECORD>" &
           "<UserID></UserID>" &
           "<DatabaseName>" & msXmlEscape(sUserDatabase) & "</DatabaseName>" &
           "</RECORD>" &
           "</tsUserDatabases>"
        ' Fixed values in this record are UserAccountCreated 1, UserLanguage D and PackageID 1.
        ' UserCreationDate is Date.Today turned into text by the concatenation, and the payment
        ' and bank elements are sent empty.
        sXML = sXML & "<tsUserAccountData>" &
            "<RECORD>" &
            "<UserLogin>" & msXmlEscape(sUserID) & "</UserLogin>" &
            "<UserPwd>" & msXmlEscape(sPWD) & "</UserPwd>" &
            "<UserTitle>" & msXmlEscape(sUserTitle) & "</UserTitle>" &
            "<UserFirstName>" & msXmlEscape(sFirstName) & "</UserFirstName>" &
            "<UserLastName>" & msXmlEscape(sLastName) & "</UserLastName>" &
            "<UserCompany>" & msXmlEscape(sCompany) & "</UserCompany>" &
            "<UserStreet>" & msXmlEscape(sStreet) & "</UserStreet>" &
            "<UserPostalCode>" & msXmlEscape(sPostalCode) & "</UserPostalCode>" &
            "<UserCity>" & msXmlEscape(sCity) & "</UserCity>" &
            "<UserCountry>" & msXmlEscape(sCountry) & "</UserCountry>" &
            "<UserTelephone>" & msXmlEscape(sUserPhone) & "</UserTelephone>" &
            "<UserFax></UserFax>" &
            "<UserEmail>" & msXmlEscape(sEmail) & "</UserEmail>" &
            "<UserEdition>" & msXmlEscape(sUserEditions) & "</UserEdition>" &
            "<UserNewsletter>" & glCInt(bNewsletter) & "</UserNewsletter>" &
               "<UserBranch></UserBranch>" &
               "<UserTurnOver></UserTurnOver>" &
               "<UserEmployees></UserEmployees>" &
               "<UserReferrer></UserReferrer>" &
               "<UserPayment></UserPayment>" &
               "<UserBank></UserBank>" &
               "<UserCardCompany></UserCardCompany>" &
               "<UserBLZ></UserBLZ>" &
               "<UserCardNumber></UserCardNumber>" &
               "<UserAccount></UserAccount>" &
               "<UserCardMonth></UserCardMonth>" &
               "<UserCardYear></UserCardYear>" &
               "<UserAltOwner></UserAltOwner>" &
               "<UserAccountCreated>1</UserAccountCreated>" &
               "<UserCreationDate>" & Date.Today & "</UserCreationDate>" &
               "<PartnerID></PartnerID>" &
               "<Advisor></Advisor>" &
               "<ForeignUser></ForeignUser>" &
               "<Reminders></Reminders>" &
               "<Monition></Monition>" &
               "<MaxUsers></MaxUsers>" &
               "<UserHTMLMail>" & glCInt(bNewsHTMLFormat) & "</UserHTMLMail>" &
               "<UserLanguage>D</UserLanguage>" &
               "<UserInterestType>" & lUserInterestType & "</UserInterestType>" &
               "<SystemPartner></SystemPartner>" &
               "<UserPosition>" & msXmlEscape(sPosition) & "</UserPosition>" &
               "<UserWebsite>" & msXmlEscape(sWebsite) & "</UserWebsite>" &
               "<UserWhoPointedTo>" & msXmlEscape(sWhoPointedTo) & "</UserWhoPointedTo>" &
               "<UserIndustrySectorID>" & lUserIndustrySectorID & "</UserIndustrySectorID>" &
               "<UserIndustrySector>" & msXmlEscape(sUserIndustrySector) & "</UserIndustrySector>" &
               "<PackageID>1</PackageID>" &
           "</RECORD>" &
           "</tsUserAccountData>"
        sXML = sXML & "</DlgParams>"

        Return sXML

    End Function

    'Request
    Public Function bCreateUser(ByVal oClientInfo As ClientInfo, ByRef sResult As String) As Boolean

        ' Cleared first; it then holds either the error text below or whatever gbSendPartnerMethod
        ' writes into it.
        sResult = ""
        Dim sXML As String
        Dim lPartnerID As Integer

        ' The unique name has to be assigned before msGetXml runs, because the XML reads sUserID.
        sUserID = msCheckUserID(oClientInfo, sUserID)
        sXML = msGetXml(oClientInfo)
        ' Reads SettingValue of the SaaSDemoPartnerID row in tsSettings of the system database.
        ' The default 0 is returned when no value is found and is treated as a missing setting.
        lPartnerID = glGetDBValue(oClientInfo, "SettingValue", "tsSettings",
                    "Setting=" & gsStr2Sql("SaaSDemoPartnerID"), 0, wfEnumDataSources.wfDataSysDB)
        If lPartnerID = 0 Then
            sResult = "Entry 'SaaSDemoPartnerID' in tsSettings does not exists!"
            oClientInfo.LogSysEvent(sResult)
            bCreateUser = False
        Else
            ' The partner service gets the XML before bSaveHostingUser fills in the
            ' initials. The local row is written only if the partner call succeeded.
            bCreateUser = gbSendPartnerMethod(oClientInfo, lPartnerID, "CreateUser", sXML, 0, 0, sResult)
            If bCreateUser Then bCreateUser = bSaveHostingUser(oClientInfo, sXML)
        End If

    End Function

    ''' <summary>
    ''' Fills in the generated values and then runs bCreateUser; the caller gets only success or
    ''' failure, not the result text.
    ''' </summary>
    Public Function bCreateUserData(ByVal oClientInfo As ClientInfo) As Boolean

        Dim sResult, sDBName As String

        sResult = ""
        sDBName = ""
        ' The DemoDB registry value under Options\Hosting names the database; a failing lookup and
        ' an empty value both fall back to wfData.
        Try
            gbGetRegistryValueString("Options\Hosting", "DemoDB", sDBName, True, "")
        Catch ex As Exception
            sDBName = "wfData"
        End Try
        If sDBName = "" Then sDBName = "wfData"

        ' Replaces any password the caller set; the generator is called with 6.
        sPWD = gsCreatePassword(6)
        sUserDatabase = sDBName
        sUserEditions = gsDetermineEdition(0)

        sUserLanguage = "D"

        bCreateUserData = bCreateUser(oClientInfo, sResult)

    End Function

    ''' <summary>
    ''' Returns True when no tdHostingUsers row has exactly this UserName. bCreateUser does not rely
    ''' on this check, because msCheckUserID varies a taken name anyway.
    ''' </summary>
    Public Function bCheckUserName(ByVal oClientInfo As ClientInfo) As Boolean

        Dim bExists As Boolean

        bExists = gbDBExists(oClientInfo, "UserName", "tdHostingUsers",
                    "UserName=" & gsStr2Sql(sUserID), wfEnumDataSources.wfDataWFDB)
        bCheckUserName = Not bExists

    End Function

    ''' <summary>
    ''' Stores the tsUsers record of the XML as one row of tdHostingUsers. Returns False when the
    ''' XML does not load, when the insert expression cannot be built, or when an exception is
    ''' raised inside the Try block.
    ''' </summary>
    Private Function bSaveHostingUser(ByVal oClientInfo As ClientInfo, ByVal sXML As String) As Boolean

        Dim oNode As XmlNode
        Dim oXML As XmlDocument = Nothing
        ' These locals shadow the properties of the same names, so the values here come from the
        ' XML, not from the object.
        Dim sFirstName, sLastName, sUserID, sInitials, sInsert As String
        Dim sFields As String = ""
        Dim sValues As String = ""
        Dim sError As String
        sError = ""

        Try
            oXML = New XmlDocument()
            If Not oXML.loadXML(sXML) Then
                sError = gsTranslate(oClientInfo, "Error - Fehler bei der Parameterübergabe ") & sXML
                oClientInfo.LogSysEvent(sError)
                Return False
            End If
            ' Only this record is stored locally; the other three sections of the XML are not used
            ' here.
            oNode = oXML.documentElement.selectSingleNode("//DlgParams/tsUsers/RECORD")
            sUserID = oNode.selectSingleNode("UserName").text
            sFirstName = oNode.selectSingleNode("UserName1").text
            sLastName = oNode.selectSingleNode("UserName2").text
            ' Checked again at insert time and written back into the record, so the inserted
            ' UserName was free at this moment even if the partner service received an earlier
            ' variant.
            sUserID = msCheckUserID(oClientInfo, sUserID)
            oNode.selectSingleNode("UserName").text = sUserID
            ' The initials depend on rows already in tdHostingUsers, so they are computed just
            ' before the insert.
            sInitials = msCalcInitials(oClientInfo, sFirstName, sLastName)
            oNode.selectSingleNode("UserInitials").text = sInitials

            ' Maps the RECORD elements to table columns using the tableUsers.xml description under
            ' the application path, returning the column list in sFields and the value list in
            ' sValues.
            If Not gbBuildInsertExpression(oClientInfo, oNode.xml, oClientInfo.sAppPath & "/ie50/Transfer/UserData/tableUsers.xml",
                                sFields, sValues, sError, False, -1) Then
                sError = gsTranslate(oClientInfo, "Fehler bei Generierung INSERT:") & sError
                oClientInfo.LogSysEvent("HostingDemoUser:" & sError)
                ' Exit Function leaves the return value at its default, False.
                Exit Function
            End If
            ' With no mapped fields nothing is inserted, but the method still returns True.
            If Not sFields = "" Then
                sInsert = "INSERT INTO tdHostingUsers(" & sFields & ")VALUES (" &
                   sValues & ")"
                glDBExecute(oClientInfo, sInsert)
            End If
        Catch ex As Exception
            sError = "Fehler bei HostingDemoUser.bSaveHostingUser: " & ex.Message
            oClientInfo.LogSysEvent(sError)
            Return False
        End Try

        bSaveHostingUser = True

    End Function

    'Wenn ID existiert, durch Anhängen einer Ziffer variieren
    Private Function msCheckUserID(ByVal oClientInfo As ClientInfo, ByVal sUserID As String) As String

        Dim bExists As Boolean
        Dim lNumber As Integer
        Dim sCheck As String
        Dim sID As String

        sID = sUserID
        ' Each call makes one existence query and recurses with a new candidate until it reaches a
        ' name that is not taken.
        bExists = gbDBExists(oClientInfo, "UserName", "tdHostingUsers",
                    "UserName=" & gsStr2Sql(sUserID), wfEnumDataSources.wfDataWFDB)
        If bExists Then
            ' Only the last character counts as a counter: anna becomes anna1, anna1 becomes
            ' anna2, anna9 becomes anna10, and anna19 becomes anna110 because only its trailing 9
            ' is incremented.
            If IsNumeric(Right(sUserID, 1)) Then
                lNumber = glCInt(Right(sUserID, 1)) + 1
                sCheck = Left(sUserID, Len(sUserID) - 1) & lNumber.ToString
                sID = msCheckUserID(oClientInfo, sCheck)
            Else
                sID = msCheckUserID(oClientInfo, sUserID & "1")
            End If
        End If
        Return sID
    End Function

    'Kürzel generieren, wenn nicht eindeutig, erhöhen
    Private Function msCalcInitials(ByVal oClientInfo As ClientInfo, ByVal sFirstName As String, ByVal sLastName As String) As String

        Dim sInitials As String
        Dim rs As Recordset
        Dim lMax, lNr, i As Integer
        Dim sXInitials As String

        ' Two upper-case letters taken from the start of the first and last name, so anna berg
        ' gives AB; an empty name adds no letter.
        sInitials = UCase(Mid(sFirstName, 1, 1)) & UCase(Mid(sLastName, 1, 1))
        ' In LIKE an underscore matches any single character, so a literal underscore in a name is
        ' bracketed to match only itself.
        sXInitials = Replace(sInitials, "_", "[_]")
        ' The three underscores match exactly three more characters, so only AB plus a
        ' three-character suffix is read, ordered by UserInitials.
        rs = grsGetDBRecordset(oClientInfo, "UserInitials", "tdHostingUsers",
                    "UserInitials LIKE " & gsStr2Sql(sXInitials & "___"),
                    "", "UserInitials", wfEnumDataSources.wfDataWFDB)

        lMax = 0
        Do While Not rs.EOF
            ' Takes the number after the two letters, e.g. 7 from AB007.
            lNr = glCInt(Mid(rs.Fields(0).sValue, 3, Len(rs.Fields(0).sValue)))
            ' Stops at the first gap: for AB001, AB002 and AB004 the loop ends at 4 with lMax 2,
            ' so AB003 is used next. The first record always becomes the start, so if only AB005
            ' exists the result is AB006.
            If Not lMax = 0 And lMax + 1 < lNr Then
                Exit Do
            Else
                lMax = lNr
            End If
            rs.MoveNext()
        Loop

        ' With Step -1 the loop runs while i is at least the end value, which pads the number to
        ' three digits. For 3 the end is -1 and two zeros are added (AB003), for 12 one zero is
        ' added (AB012), and for 100 none (AB100).
        For i = 0 To Len(CStr(lMax + 1)) - 2 Step -1
            sInitials = sInitials & "0"
        Next

        sInitials = sInitials & (lMax + 1)

        msCalcInitials = sInitials

    End Function
End Class
