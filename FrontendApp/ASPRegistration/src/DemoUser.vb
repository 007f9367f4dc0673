Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.SysEvents
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Main.BusinessLinks
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Xml.XmlFunctions
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Email
''' <summary>
''' Holds one demo-account registration and carries it through sign-up: gbInitFromXML fills the
''' fields from a DlgParams document, with unknown elements kept in the oMember bag, and gsXml
''' serializes the same state for event handlers, required-field checks and the account-data insert.
''' gsAddNewDemoUser validates the input, writes user, database, account-data and edition rows, then
''' mails credentials and an internal notice through gsCreateBody and gSendMail, returning "OK" or a
''' message. When a setting allows it and oClientInfoHosting is set, it also creates an address,
''' prospect, contact and lead there and hands the lead to a partner, using msGetAddressXML as
''' payload.
''' </summary>
Public Class DemoUser
    ''' <summary>
    ''' Login name. gsAddNewDemoUser validates it and, when the SaaS login setting is on, replaces
    ''' it with the login name the hosting service returns.
    ''' </summary>
    Private msUserID As String
    ''' <summary>
    ''' Plain password as entered or generated. gsXml and the welcome mail carry it in clear form,
    ''' while tsUsers and tsUserAccountData end up with gsEncryptString of it.
    ''' </summary>
    Private msPWD As String
    Private msEmail As String
    Private msFirstName As String
    Private msLastName As String
    Private msStreet As String
    Private msPostalCode As String
    Private msCity As String
    Private msCountry As String
    ''' <summary>
    ''' Written through CInt both to tsUsers and by gsXml, so True is stored as -1 and False as 0.
    ''' </summary>
    Private mbNewsletter As Boolean
    ''' <summary>
    ''' Chooses HTML or plain text for the welcome mail and decides whether the salutation is
    ''' HTML-encoded before it goes into the body.
    ''' </summary>
    Private mbNewsHTMLFormat As Boolean
    ''' <summary>
    ''' Set only from the SystemPartner element and echoed by gsXml under that same element name.
    ''' </summary>
    Private msPartnerInfo As String
    ''' <summary>
    ''' Stored as whatever number the XML held; gsCreateBody later reads the persisted value from
    ''' tsUserAccountData, not this field.
    ''' </summary>
    Private mlUserInterestType As UserInterestTypes
    Private msUserLanguage As String
    Private msUserPhone As String
    Private msWebsite As String
    ''' <summary>
    ''' Never taken from the caller in practice: gsAddNewDemoUser overwrites it with gsCalcInitials,
    ''' and the result keys the tsUserDatabases and tsUserEditions rows.
    ''' </summary>
    Private msUserInitials As String
    Private msCompany As String
    Private msPosition As String
    Private msWhoPointedTo As String
    ''' <summary>
    ''' Looked up against tdIndustrySectors.SectorID in the main data when the internal notification
    ''' is built.
    ''' </summary>
    Private mlUserIndustrySectorID As Int32
    Private msUserTitle As String
    ''' <summary>
    ''' Set only from the PortalID element and written to tdAddresses.PortalID by mlCreateProspect;
    ''' gsXml does not emit it.
    ''' </summary>
    Private msPortalID As String
    ''' <summary>
    ''' Context used for creating the prospect and lead and for the partner transfer; when it is
    ''' Nothing, gsAddNewDemoUser logs the fact and skips the transfer.
    ''' </summary>
    Private moClientInfoHosting As ClientInfo
    ''' <summary>
    ''' Backing store for oMember, created on first access rather than in a constructor.
    ''' </summary>
    Private moDynamic As DynamicObject

    Public Property oClientInfoHosting As ClientInfo
        Get
            Return Me.moClientInfoHosting
        End Get
        Set(value As ClientInfo)
            Me.moClientInfoHosting = value
        End Set
    End Property

    Public Property sWhoPointedTo() As String
        Get
            Return msWhoPointedTo
        End Get
        Set(ByVal Value As String)
            msWhoPointedTo = Value
        End Set
    End Property
    ''' <summary>
    ''' Interest type codes; gsCreateBody labels 1 and 2 and prints any other stored number as it
    ''' is.
    ''' </summary>
    Public Enum UserInterestTypes
        mlUser = 1
        mlPartner = 2
    End Enum
    Public Property sPosition() As String
        Get
            Return msPosition
        End Get
        Set(ByVal Value As String)
            msPosition = Value
        End Set
    End Property
    Public Property sCompany() As String
        Get
            Return msCompany
        End Get
        Set(ByVal Value As String)
            msCompany = Value
        End Set
    End Property
    ''' <summary>
    ''' Created on first read, so callers never receive Nothing. gsXml writes every entry as an
    ''' extra element, gsAddNewDemoUser defaults its UserTitle entry, and gsCreateBody reads
    ''' Systempartner and UserProfession from it.
    ''' </summary>
    Public ReadOnly Property oMember() As DynamicObject
        Get
            If moDynamic Is Nothing Then moDynamic = New DynamicObject
            Return moDynamic
        End Get
    End Property
    Public Property sUserInitials() As String
        Get
            Return msUserInitials
        End Get
        Set(ByVal Value As String)
            msUserInitials = Value
        End Set
    End Property
    Public Property sUserID() As String
        Get
            Return msUserID
        End Get
        Set(ByVal Value As String)
            msUserID = Value
        End Set
    End Property
    ''' <summary>
    ''' Leaving this empty makes gsAddNewDemoUser fill it with gsCreatePassword(6) before the before
    ''' event is raised.
    ''' </summary>
    Public Property sPWD() As String
        Get
            Return msPWD
        End Get
        Set(ByVal Value As String)
            msPWD = Value
        End Set
    End Property
    Public Property sEmail() As String
        Get
            Return msEmail
        End Get
        Set(ByVal Value As String)
            msEmail = Value
        End Set
    End Property
    Public Property sFirstName() As String
        Get
            Return msFirstName
        End Get
        Set(ByVal Value As String)
            msFirstName = Value
        End Set
    End Property
    Public Property sLastName() As String
        Get
            Return msLastName
        End Get
        Set(ByVal Value As String)
            msLastName = Value
        End Set
    End Property
    Public Property sUserTitle() As String
        Get
            Return msUserTitle
        End Get
        Set(ByVal Value As String)
            msUserTitle = Value
        End Set
    End Property
    Public Property sStreet() As String
        Get
            Return msStreet
        End Get
        Set(ByVal Value As String)
            msStreet = Value
        End Set
    End Property
    Public Property sPostalCode() As String
        Get
            Return msPostalCode
        End Get
        Set(ByVal Value As String)
            msPostalCode = Value
        End Set
    End Property
    Public Property sCity() As String
        Get
            Return msCity
        End Get
        Set(ByVal Value As String)
            msCity = Value
        End Set
    End Property
    Public Property sCountry() As String
        Get
            Return msCountry
        End Get
        Set(ByVal Value As String)
            msCountry = Value
        End Set
    End Property
    Public Property bNewsletter() As Boolean
        Get
            Return mbNewsletter
        End Get
        Set(ByVal Value As Boolean)
            mbNewsletter = Value
        End Set
    End Property
    Public Property bNewsHTMLFormat() As Boolean
        Get
            Return mbNewsHTMLFormat
        End Get
        Set(ByVal Value As Boolean)
            mbNewsHTMLFormat = Value
        End Set
    End Property
    Public Property lUserInterestType() As UserInterestTypes
        Get
            Return mlUserInterestType
        End Get
        Set(ByVal Value As UserInterestTypes)
            mlUserInterestType = Value
        End Set
    End Property
    Public Property lUserIndustrySectorID() As Int32
        Get
            Return mlUserIndustrySectorID
        End Get
        Set(ByVal Value As Int32)
            mlUserIndustrySectorID = Value
        End Set
    End Property

    Public Property sUserLanguage() As String
        Get
            Return msUserLanguage
        End Get
        Set(ByVal Value As String)
            msUserLanguage = Value
        End Set
    End Property
    Public Property sWebsite() As String
        Get
            Return msWebsite
        End Get
        Set(ByVal Value As String)
            msWebsite = Value
        End Set
    End Property
    Public Property sUserPhone() As String
        Get
            Return msUserPhone
        End Get
        Set(ByVal Value As String)
            msUserPhone = Value
        End Set
    End Property
    ''' <summary>
    ''' Registers the demo user end to end and returns "OK" on success; any other return value is a
    ''' message, either a translated validation text, an event or hosting error, or an exception
    ''' message. The order is fixed: before event, validation, tsUsers and tsUserDatabases inserts,
    ''' account-data insert, mails and edition row, optional lead transfer, optional hosting login,
    ''' after event. bSendConfirmationEmail gates only the credential mail to the user.
    ''' </summary>
    Public Function gsAddNewDemoUser(ByVal oClientInfo As ClientInfo, ByVal bSendConfirmationEmail As Boolean) As String
        Dim sQuery As String
        Dim sError As String = ""
        Dim sInsertError As String = ""
        Dim sInsertFields As String
        Dim sInsertValues As String
        ' Never reassigned in this method, so the demo wording and the edition insert branch are
        ' always the ones chosen.
        Dim lUserType As Int32 = 1
        Dim sSalutation As String
        Dim sSubject As String
        Dim sBody As String
        Dim sEmailType As String
        Dim sProdName As String
        ' Captures the SaaSStoreUserInside setting once; it decides both how uniqueness is checked
        ' and whether the hosting service issues the final login name at the end.
        Dim bSaaSLogInName As Boolean = False
        ' Event container; a new one is built for the after event, so handlers of the two events
        ' see different contents.
        Dim moDemoUser As DynamicObject

        Try
            '------------ raise before event
            moDemoUser = New DynamicObject
            ' Handlers receive this live object, so any property they change is seen by the
            ' validation and inserts that follow.
            moDemoUser.Prop("DemoUser") = Me
            Dim sDBTemplate As String

            ' Generated before the event is raised so handlers already see the final password;
            ' this same plain value is later mailed and encrypted for storage.
            If Me.msPWD = "" Then Me.msPWD = gsCreatePassword(6)

            ' A False result aborts registration before anything is written; the handler's message
            ' is logged in oErrors and also returned to the caller.
            If Not gbRaiseBeforeEventObject(oClientInfo, "DemoUser", "AddNewDemoUser", "", moDemoUser, sError) Then
                oClientInfo.oErrors.bAdd(0, sError, "", PublicEnums.wfEnumErrorTypes.wfineError, 0)
                gsAddNewDemoUser = sError
                Exit Function
            End If
            '----------------------------------

            '------------------------------------
            If Me.msUserID = "" Then
                ' Validation failures return a translated German source text and leave the
                ' database untouched, since only reads happen up to the first insert.
                gsAddNewDemoUser = gsTranslate(oClientInfo, "Sie haben keinen Benutzernamen angeben!")
                Exit Function
            End If
            ' The two-character minimum also guarantees that the fallback initials below, built
            ' from the first and second login characters, have two letters.
            If Me.msUserID.Length < 2 Then
                gsAddNewDemoUser = gsTranslate(oClientInfo, "Der Benutzernamen muss mindestens 2 Zeichen lang sein!")
                Exit Function
            End If
            ' The login is checked against the KEY format before any uniqueness lookup, so names
            ' with special characters never reach the database queries.
            If gbCheckFormat("KEY", msUserID) = False Then
                gsAddNewDemoUser = gsTranslate(oClientInfo, "Bitte verwenden Sie im Benutzernamen keine Sonderzeichen")
                Exit Function
            End If
            ' When this setting is true, the hosting service decides whether the name is free and
            ' later issues the real login; otherwise uniqueness is checked against
            ' tsUsers.UserName directly.
            bSaaSLogInName = gbGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='SaaSStoreUserInside'", False, PublicEnums.wfEnumDataSources.wfSysData)
            If bSaaSLogInName Then
                If Hosting.bCheckUserName(oClientInfo, Me.msUserID) = False Then
                    gsAddNewDemoUser = gsTranslate(oClientInfo, "Bitte wählen Sie einen anderen Benutzernamen!")
                    Exit Function
                End If
            Else
                If gbDBExists(oClientInfo, "UserName", "tsUsers", "UserName=" & gsStr2Sql(Me.msUserID), PublicEnums.wfEnumDataSources.wfSysData) Then
                    gsAddNewDemoUser = gsTranslate(oClientInfo, "Bitte wählen Sie einen anderen Benutzernamen!")
                    Exit Function
                End If
            End If

            ' A language is mandatory because it is written to tsUsers.UserLanguage and echoed
            ' into the account data through gsXml.
            If msUserLanguage = "" Then
                gsAddNewDemoUser = gsTranslate(oClientInfo, "Sie müssen eine Sprache auswählen!")
                Exit Function
            End If

            ' An empty address and a malformed one produce different messages; the format test
            ' runs only when something was entered.
            If msEmail = "" Then
                gsAddNewDemoUser = gsTranslate(oClientInfo, "Sie haben keine E-Mailadresse angegeben!")
                Exit Function
            ElseIf gbCheckEmailAdress(msEmail) = False Then
                gsAddNewDemoUser = gsTranslate(oClientInfo, "Sie haben keine gültige E-Mailadresse angegeben!")
                Exit Function
            End If

            ' With both names given, initials come from their first letters; otherwise from the
            ' first two login characters. Example: first name starting with j and last name
            ' starting with d give JD plus the next free three-digit number, such as JD001.
            If msFirstName <> "" And msLastName <> "" Then
                ' Name ist eingegeben worden
                msUserInitials = gsCalcInitials(oClientInfo, msFirstName, msLastName)
            Else
                ' Name ist nicht eingegeben worden, Empfehlung aus Angemeldetem Benutzername
                msUserInitials = gsCalcInitials(oClientInfo, Mid(msUserID, 1, 1), Mid(msUserID, 2, 1))
            End If


            ' The field list and value list must stay in the same order, since the values are
            ' joined positionally into the INSERT below.
            sInsertFields = "UserName,UserPWD,UserDesc,UserInitials,UserEMail,UserLanguage,UserNewsletter,UserAddrTitle"
            sInsertValues = gsStr2Sql(Me.msUserID) & ","
            sInsertValues = sInsertValues & gsStr2Sql(gsEncryptString(Me.msPWD)) & ","
            ' Left caps the display name at 50 characters; with both names empty the stored
            ' description is a single space.
            sInsertValues = sInsertValues & gsStr2Sql(Left(Me.msFirstName & " " & Me.msLastName, 50)) & ","
            sInsertValues = sInsertValues & gsStr2Sql(msUserInitials) & ","
            sInsertValues = sInsertValues & gsStr2Sql(Left(Me.msEmail, 100)) & ","
            sInsertValues = sInsertValues & gsStr2Sql(msUserLanguage) & ","
            ' CInt of a Boolean gives -1 for True and 0 for False, so a subscriber is stored as
            ' -1.
            sInsertValues = sInsertValues & CInt(mbNewsletter) & ","
            ' The title is cut to 6 characters in tsUsers, while the full value still goes to
            ' gsXml and later to the contact record.
            sInsertValues = sInsertValues & gsStr2Sql(Left(Me.msUserTitle, 6))
            sQuery = "INSERT INTO tsUsers (" & sInsertFields & ") VALUES (" & sInsertValues & ")"
            glDBExecute(oClientInfo, sQuery, PublicEnums.wfEnumDataSources.wfSysData)
            ' Names the database the new user is assigned to, with wfData passed as the fallback
            ' argument for a missing setting.
            sDBTemplate = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='DemoDB_UserAccounts'", "wfData", PublicEnums.wfEnumDataSources.wfSysData)
            sEmailType = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='Email_UserAccounts'", "abo@demo.example", PublicEnums.wfEnumDataSources.wfSysData)
            ' Comma-separated edition list that is written unchanged to tsUserEditions.Edition
            ' further down.
            sProdName = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='UsrAccntDemoEdition'", "CRM511,WWS511,ECO511,CMS511,MIS511,PPS511,HRM511", PublicEnums.wfEnumDataSources.wfSysData)

            ' The database assignment is keyed by the computed initials, not by the login name.
            glDBExecute(oClientInfo, "INSERT INTO tsUserDatabases (UserID,DatabaseName) VALUES (" & gsStr2Sql(msUserInitials) & "," & gsStr2Sql(sDBTemplate) & ")", PublicEnums.wfEnumDataSources.wfSysData)

            ' The field and value lists are rebuilt from gsXml against the XML table definition
            ' under the application path; whatever sInsertFields and sInsertValues hold afterwards
            ' goes into tsUserAccountData. A non-empty sInsertError stops here, after the tsUsers
            ' and tsUserDatabases rows already exist; nothing here removes them.
            gbBuildInsertExpression(gsXml(), oClientInfo.sAppPath & "\ie50\useraccounts\tableUserAccountData.xml", sInsertFields, sInsertValues, sInsertError, False, -1)

            If sInsertError <> "" Then
                gsAddNewDemoUser = sInsertError
                Exit Function
            End If

            Dim lIDMax As Int32
            ' The new ID is MAX(ID)+1 read at this moment; an empty table yields the fallback 0
            ' and therefore ID 1.
            lIDMax = glGetDBValue(oClientInfo, "MAX(ID)", "tsUserAccountData", "", 0, PublicEnums.wfEnumDataSources.wfSysData)
            lIDMax = lIDMax + 1

            sQuery = "INSERT INTO tsUserAccountData(ID," & sInsertFields & ") VALUES(" & lIDMax & "," & sInsertValues & ")"
            ' The welcome mail and the edition row depend on the account-data insert reporting at
            ' least one affected row.
            If glDBExecute(oClientInfo, sQuery, PublicEnums.wfEnumDataSources.wfSysData) > 0 Then
                ' UserAccountCreated=1 is the flag that gsCreateBody's lookups filter on when it
                ' reads the interest type and language for the internal notice.
                glDBUpdate(oClientInfo, "tsUserAccountData", "UserAccountCreated=1", "ID=" & lIDMax, PublicEnums.wfEnumDataSources.wfSysData)
                ' Replaces the password value that came from gsXml, which holds msPWD in plain
                ' form, with the encrypted value.
                glDBUpdate(oClientInfo, "tsUserAccountData", "UserPwd=" & gsStr2Sql(gsEncryptString(Me.msPWD)), "ID=" & lIDMax, PublicEnums.wfEnumDataSources.wfSysData)

                sSubject = "Ihre Zugangsdaten zur dorrador Demo"

                ' Both the bag entry and the field default to Herr/Frau, which matches neither
                ' Frau nor Herr in the Select below and so gets the neutral salutation.
                If oMember.sProp("UserTitle", "") = "" Then
                    oMember.Prop("UserTitle") = "Herr/Frau"
                End If
                If msUserTitle = "" Then
                    msUserTitle = "Herr/Frau"
                End If

                ' Example: title Frau and last name Berg gives the translated Sehr geehrte
                ' followed by Frau Berg; an empty title ends up as Sehr geehrte(r) Herr/Frau Berg.
                Select Case msUserTitle
                    Case "Frau"
                        sSalutation = "Sehr geehrte"
                    Case "Herr"
                        sSalutation = "Sehr geehrter"
                    Case Else
                        sSalutation = "Sehr geehrte(r)"
                End Select
                sSalutation = gsTranslate(oClientInfo, sSalutation) & " " & msUserTitle & " " & sLastName

                sSubject = gsTranslate(oClientInfo, sSubject)
                ' The salutation is encoded here because gsCreateBody inserts its title argument
                ' unencoded in HTML; the trailing comma and line break are added only in that
                ' format.
                If mbNewsHTMLFormat Then
                    sSalutation = msHtmlText(sSalutation) & ",<BR>"
                End If
                ' Mail type 0 selects the welcome template, and the plain password is part of the
                ' body handed to the mailer.
                sBody = gsCreateBody(oClientInfo, sSalutation, Me.msUserID, Me.msPWD, lUserType, 0, mbNewsHTMLFormat, "dorrador")
                If bSendConfirmationEmail Then gSendMail(oClientInfo, Me.msEmail, sSubject, sBody, mbNewsHTMLFormat, 0)
                ' tsUserEditions is keyed by initials: a missing row is inserted with UserType 0
                ' and the edition list, an existing row is updated to the same values.
                If gbDBExists(oClientInfo, "UserName", "tsUserEditions", "UserName=" & gsStr2Sql(msUserInitials), PublicEnums.wfEnumDataSources.wfSysData) = False Then
                    If lUserType = 1 Then
                        sInsertFields = "UserName,UserType,Edition"
                        sInsertValues = gsStr2Sql(msUserInitials) & ",0," & gsStr2Sql(sProdName)

                        sQuery = "INSERT INTO tsUserEditions (" & sInsertFields & ") VALUES (" & sInsertValues & ")"
                        glDBExecute(oClientInfo, sQuery, PublicEnums.wfEnumDataSources.wfSysData)
                    End If
                Else
                    sQuery = "UserType=0," & "Edition=" & gsStr2Sql(sProdName)
                    glDBUpdate(oClientInfo, "tsUserEditions", sQuery, "UserName=" & gsStr2Sql(msUserInitials), PublicEnums.wfEnumDataSources.wfSysData)
                End If
            End If

            ' The internal notice runs outside the success branch, so it is sent even when the
            ' account-data insert affected no row, and regardless of bSendConfirmationEmail.
            sBody = "Neuer Demo-Benutzer " & msCompany
            sSubject = "Neuer Demo-Benutzer " & msCompany
            sBody = gsTranslate(oClientInfo, sBody)
            sSubject = gsTranslate(oClientInfo, sSubject)
            ' With mail type 1 gsCreateBody ignores this title text and builds a table of the
            ' account data instead, always as HTML.
            sBody = gsCreateBody(oClientInfo, sBody, Me.msUserID, msPWD, lUserType, 1, True, "dorrador")
            ' Mail type 1 makes gSendMail use the user's own address as sender and the configured
            ' account address as recipient.
            gSendMail(oClientInfo, Me.msEmail, sSubject, sBody, True, 1)

            ' Only -1 starts the lead hand-off here; bTransferLead reads the same setting again
            ' and only requires it to be non-zero.
            Dim lTransferBL As Int32 = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" & gsStr2Sql("SaaSDemoUserTransferBusinessLink"), 0, PublicEnums.wfEnumDataSources.wfSysData)
            If lTransferBL = -1 Then
                If Not (oClientInfoHosting Is Nothing) Then 'StandaloneSaaS
                    Dim lProspectID As Int32
                    ' Despite the variable name, mlCreateProspect returns the new address ID, and
                    ' that address ID is what lCreateLead links the lead to. All three calls use
                    ' the hosting context for their reads and writes.
                    lProspectID = Me.mlCreateProspect(oClientInfoHosting)
                    Dim lLeadID As Int32
                    lLeadID = Me.lCreateLead(oClientInfoHosting, lProspectID)

                    Me.bTransferLead(oClientInfoHosting, lLeadID)
                Else
                    ' Without a hosting context the transfer is skipped and only logged;
                    ' registration still continues to the hosting login step and the after event.
                    oClientInfo.LogSysEvent("ASPRegistration.gsAddNewDemoUser: can't change to oClientInfoHosting")
                End If
            End If

            ' With the SaaS setting on, the stored tsUsers row is sent as XML to the hosting
            ' service, whose reply replaces msUserID. A reply starting with ERROR becomes the
            ' result, after all rows and mails are already done.
            If bSaaSLogInName Then
                Dim oRs As Recordset
                Dim sUserRecordXML As String
                ' get xml recordset for user
                oRs = grsGetDBRecordset(oClientInfo, "*", "tsUsers", "UserName=" & gsStr2Sql(Me.msUserID), "", "", PublicEnums.wfEnumDataSources.wfSysData)
                ' gsRecord2Xml output is wrapped in a tsUsers root so the hosting call receives a
                ' single-rooted document.
                sUserRecordXML = "<tsUsers>" & gsRecord2Xml(oRs) & "</tsUsers>"
                ' call SaaSHosting
                ' get logInName
                Me.msUserID = Hosting.sCreateUser(oClientInfo, sUserRecordXML)
                If Left(Me.msUserID, 5) = "ERROR" Then
                    gsAddNewDemoUser = Me.msUserID
                    Exit Function
                End If
            End If

            '------------ raise after event
            moDemoUser = New DynamicObject
            ' The after event gets a fresh container holding only serialized XML, which by now
            ' contains any login name returned by the hosting service.
            moDemoUser.Prop("DemoUserXML") = gsXml()

            ' A failing after-event handler turns an otherwise finished registration into an error
            ' result; nothing written before is rolled back.
            If Not gbRaiseAfterEventObject(oClientInfo, "DemoUser", "AddNewDemoUser", "", moDemoUser, sError) Then
                oClientInfo.oErrors.bAdd(0, sError, "", PublicEnums.wfEnumErrorTypes.wfineError, 0)
                gsAddNewDemoUser = sError
                Exit Function
            End If
            '----------------------------------
            gsAddNewDemoUser = "OK"

        Catch exc As Exception
            ' Any exception ends registration with its message as the return value; rows and mails
            ' completed before it are kept.
            oClientInfo.LogSysEvent("ASPRegistration.gsAddNewDemoUser:" & exc.Message)
            gsAddNewDemoUser = exc.Message
        End Try

    End Function
    ''' <summary>
    ''' Loads field values from an XML string whose DlgParams element holds one child per value.
    ''' Each known element name sets the matching field and every other child is stored in oMember
    ''' under its own name, so repeated calls overwrite earlier values. Returns False only when the
    ''' text cannot be parsed, after logging the parser's reason.
    ''' </summary>
    Public Function gbInitFromXML(ByVal oClientInfo As ClientInfo, ByVal sXmlValues As String) As Boolean
        Dim nChild As XmlNode
        Dim oXML As XmlDocument
        Dim sNodeName As String
        Dim nNodeCol As XmlNode

        oXML = New XmlDocument
        If Not oXML.loadXML(sXmlValues) Then
            ' Fehler beim XML-parsen
            oClientInfo.LogSysEvent(vbCrLf() & "Demouser:gbInitFromXml " & oXML.parseError.reason & vbCrLf())
            gbInitFromXML = False
            Exit Function
        End If
        ' The // path finds DlgParams at any depth; only its direct children are read.
        nNodeCol = oXML.documentElement.selectSingleNode("//DlgParams")

        For Each nChild In nNodeCol.childNodes
            sNodeName = nChild.nodeName
            Select Case sNodeName
                Case "UserLogIn"
                    Me.msUserID = nChild.text
                Case "UserPWD"
                    Me.msPWD = nChild.text
                Case "UserFirstName"
                    Me.msFirstName = nChild.text
                Case "UserLastName"
                    Me.msLastName = nChild.text
                Case "UserCompany"
                    Me.msCompany = nChild.text
                Case "UserStreet"
                    Me.msStreet = nChild.text
                Case "UserPostalCode"
                    Me.msPostalCode = nChild.text
                Case "UserCity"
                    Me.msCity = nChild.text
                Case "UserCountry"
                    Me.msCountry = nChild.text
                Case "UserEmail"
                    Me.msEmail = nChild.text
                Case "UserNewsletter"
                    ' The text goes through glCInt before gbCBool, so the flag is expected as a
                    ' number such as 1 or 0.
                    Me.mbNewsletter = gbCBool(glCInt(nChild.text))
                Case "UserHTMLFormat"
                    Me.mbNewsHTMLFormat = gbCBool(glCInt(nChild.text))
                Case "UserLanguage"
                    Me.msUserLanguage = nChild.text
                Case "UserInterestType"
                    ' The number is stored as given without checking it against the two enum
                    ' values.
                    Me.mlUserInterestType = glCInt(nChild.text)
                Case "SystemPartner"
                    Me.msPartnerInfo = nChild.text
                Case "UserWhoPointedTo"
                    Me.msWhoPointedTo = nChild.text
                Case "UserWebsite"
                    Me.msWebsite = nChild.text
                Case "UserPosition"
                    Me.msPosition = nChild.text
                Case "UserTelephone"
                    Me.msUserPhone = nChild.text
                Case "UserIndustrySectorID"
                    Me.mlUserIndustrySectorID = glCInt(nChild.text)
                Case "UserTitle"
                    Me.msUserTitle = nChild.text
                Case "PortalID"
                    Me.msPortalID = nChild.text
                Case Else
                    ' Unrecognised elements are kept as text; gsXml writes them back out and
                    ' gsCreateBody can read selected ones.
                    oMember.Prop(sNodeName) = nChild.text
            End Select
        Next

        Return True
    End Function

    ''' <summary>
    ''' Serializes the current state into a tsUserAccountData element with one child per field, each
    ''' text value passed through gsXMLEncode and each on its own line. gsAddNewDemoUser builds its
    ''' account-data insert and after event from this output, and gsCheckRequiredFields queries it.
    ''' The password appears in plain text.
    ''' </summary>
    Public Function gsXml() As String
        Dim oProp As DynamicObjectProperty
        Dim sXml As New FastString

        sXml.bAppend("<tsUserAccountData>" & vbCrLf())
        sXml.bAppend("<UserLogIn>" & gsXMLEncode(Me.msUserID) & "</UserLogIn>" & vbCrLf())
        sXml.bAppend("<UserPWD>" & gsXMLEncode(Me.msPWD) & "</UserPWD>" & vbCrLf())
        sXml.bAppend("<UserTitle>" & gsXMLEncode(Me.msUserTitle) & "</UserTitle>" & vbCrLf())
        sXml.bAppend("<UserFirstName>" & gsXMLEncode(Me.msFirstName) & "</UserFirstName>" & vbCrLf())
        sXml.bAppend("<UserLastName>" & gsXMLEncode(Me.msLastName) & "</UserLastName>" & vbCrLf())
        sXml.bAppend("<UserCompany>" & gsXMLEncode(Me.msCompany) & "</UserCompany>" & vbCrLf())
        sXml.bAppend("<UserStreet>" & gsXMLEncode(Me.msStreet) & "</UserStreet>" & vbCrLf())
        sXml.bAppend("<UserPostalCode>" & gsXMLEncode(Me.msPostalCode) & "</UserPostalCode>" & vbCrLf())
        sXml.bAppend("<UserCity>" & gsXMLEncode(Me.msCity) & "</UserCity>" & vbCrLf())
        sXml.bAppend("<UserCountry>" & gsXMLEncode(Me.msCountry) & "</UserCountry>" & vbCrLf())
        sXml.bAppend("<UserTelephone>" & gsXMLEncode(Me.msUserPhone) & "</UserTelephone>" & vbCrLf())
        sXml.bAppend("<UserEmail>" & gsXMLEncode(Me.msEmail) & "</UserEmail>" & vbCrLf())
        ' CInt turns the flag into -1 or 0, matching what the tsUsers insert stores.
        sXml.bAppend("<UserNewsletter>" & CInt(mbNewsletter) & "</UserNewsletter>" & vbCrLf())
        sXml.bAppend("<UserHTMLMail>" & CInt(mbNewsHTMLFormat) & "</UserHTMLMail>" & vbCrLf())
        sXml.bAppend("<UserLanguage>" & gsXMLEncode(Me.msUserLanguage) & "</UserLanguage>" & vbCrLf())
        ' The enum is written as its number, such as 1 or 2.
        sXml.bAppend("<UserInterestType>" & CInt(Me.mlUserInterestType) & "</UserInterestType>" & vbCrLf())
        sXml.bAppend("<SystemPartner>" & gsXMLEncode(Me.msPartnerInfo) & "</SystemPartner>" & vbCrLf())
        sXml.bAppend("<UserWhoPointedTo>" & gsXMLEncode(Me.msWhoPointedTo) & "</UserWhoPointedTo>" & vbCrLf())
        sXml.bAppend("<UserWebsite>" & gsXMLEncode(Me.msWebsite) & "</UserWebsite>" & vbCrLf())
        sXml.bAppend("<UserPosition>" & gsXMLEncode(Me.msPosition) & "</UserPosition>" & vbCrLf())
        ' The creation date is today's date in the current culture's short format, computed on
        ' each call rather than stored.
        sXml.bAppend("<UserCreationDate>" & gsXMLEncode(Date.Today.ToShortDateString()) & "</UserCreationDate>" & vbCrLf())
        sXml.bAppend("<UserIndustrySectorID>" & Me.mlUserIndustrySectorID & "</UserIndustrySectorID>" & vbCrLf())

        ' Every oMember entry follows as an element named after the entry, so entry names must be
        ' valid XML element names for the result to load again.
        For Each oProp In Me.oMember
            sXml.bAppend("<" & oProp.sName & ">" & gsXMLEncode(CStr(oProp.vntValue)) & "</" & oProp.sName & ">" & vbCrLf())
        Next

        sXml.bAppend("</tsUserAccountData>" & vbCrLf())
        gsXml = sXml.sString
    End Function
    ''' <summary>
    ''' Returns the 1-based position of the last occurrence of sFind in sVal, or 0 when it is absent
    ''' or sVal is Nothing. Example: sVal a.b.c and sFind a dot give LastIndexOf 3, so the result is
    ''' 4. With bBinaryMode False both strings are upper-cased first, making the search
    ''' case-insensitive.
    ''' </summary>
    Private Function InStrRev(Optional ByVal sVal As String = "", Optional ByVal sFind As String = "", Optional ByVal bBinaryMode As Boolean = True) As Int32
        If sVal Is Nothing Then Return 0
        If bBinaryMode = False Then
            sFind = sFind.ToUpper()
            sVal = sVal.ToUpper()
        End If
        Return sVal.LastIndexOf(sFind) + 1
    End Function

    ''' <summary>
    ''' HTML-encodes a value for mail bodies and turns Nothing into an empty string. Example:
    ''' &lt;b&gt; becomes &amp;lt;b&amp;gt;.
    ''' </summary>
    Private Shared Function msHtmlText(ByVal sValue As String) As String
        If sValue Is Nothing Then Return ""
        Return System.Net.WebUtility.HtmlEncode(sValue)
    End Function

    ''' <summary>
    ''' Builds the next free initials code from the first letters of the two names, two upper-case
    ''' letters followed by a three-digit number. It reads existing codes with the same letters from
    ''' tsUsers, walks them in order and takes the number after the last one before the first gap,
    ''' or after the highest one.
    ''' </summary>
    Public Function gsCalcInitials(ByVal oClientInfo As ClientInfo, ByVal sFirstName As String, ByVal sLastName As String) As String
        Dim sInitials As String, i As Int32
        Dim rs As Recordset
        Dim lLast As Int32
        Dim sInitTemp As String

        ' Only the first character of each argument counts, upper-cased; an empty argument
        ' contributes nothing to the prefix.
        sInitials = UCase(Mid(sFirstName, 1, 1)) & UCase(Mid(sLastName, 1, 1))

        ' vorhandene Kürzel mit diesen Anfangsbuchstaben lesen und die erste freie Nummer ermitteln
        sInitTemp = Replace(sInitials, "_", "[_]", True)
        ' Underscore is escaped as [_] so a literal underscore in the letters is no wildcard; the
        ' three trailing _ wildcards then match exactly three characters, so AB matches AB001 but
        ' not AB01. Rows come sorted by UserInitials.
        rs = grsGetDBRecordset(oClientInfo, "UserInitials", "tsUsers", "UserInitials LIKE " & gsStr2Sql(sInitTemp & "___"), "", "UserInitials", PublicEnums.wfEnumDataSources.wfSysData)
        lLast = 0
        Do While rs.EOF = False
            Dim lVal As Int32
            ' Mid from position 3 takes everything after the two letters, and glCInt turns 001
            ' into 1.
            lVal = glCInt(Mid(rs(0).sValue, 3, Len(rs(0).sValue)))
            ' A gap after the first existing number stops the scan; a gap before the first one is
            ' not filled, because lLast is still 0 then. Example: AB001, AB002, AB004 stops at 4
            ' and yields 3, while AB003 alone yields 4.
            If lLast <> 0 And lLast + 1 < lVal Then Exit Do
            lLast = lVal
            rs.MoveNext()
        Loop
        ' The descending loop pads the number to three digits: for 1 the bound is -1, so i takes 0
        ' and -1 and adds 00; for 10 it runs once; from 100 on it does not run. Example: letters
        ' AB with lLast 2 return AB003.
        For i = 0 To Len(CStr(lLast + 1)) - 2 Step -1
            sInitials = sInitials & "0"
        Next
        Return sInitials & (lLast + 1)
    End Function

    ''' <summary>
    ''' Returns the initials stored for a login, or an empty string when no tsUsers row matches.
    ''' </summary>
    Public Function gsGetInitialsByUserName(ByVal oClientInfo As ClientInfo, ByVal sLogIn As String) As String
        gsGetInitialsByUserName = gsGetDBValue(oClientInfo, "UserInitials", "tsUsers", "UserName=" & gsStr2Sql(sLogIn), "", PublicEnums.wfEnumDataSources.wfSysData)
    End Function
    ''' <summary>
    ''' Reverse lookup of the login for an initials code, again empty when nothing matches.
    ''' </summary>
    Public Function gsGetUserNameByInitials(ByVal oClientInfo As ClientInfo, ByVal sUserIni As String) As String
        gsGetUserNameByInitials = gsGetDBValue(oClientInfo, "UserName", "tsUsers", "UserInitials=" & gsStr2Sql(sUserIni), "", PublicEnums.wfEnumDataSources.wfSysData)
    End Function
    ''' <summary>
    ''' Produces the next free initials code from the first two login characters followed by six
    ''' random upper-case letters, for example JD001 plus six letters, eleven characters in all.
    ''' </summary>
    Public Function gsGetPasswordbyLogIn(ByVal oClientInfo As ClientInfo, ByVal sLogIn As String) As String
        Dim sInitials As String
        Dim j, i As Int32
        Dim oRng As New System.Security.Cryptography.RNGCryptoServiceProvider
        Dim aRandom(0) As Byte

        sInitials = gsCalcInitials(oClientInfo, Mid(sLogIn, 1, 1), Mid(sLogIn, 2, 1))

        For i = 1 To 6
            ' Bytes of 234 or more are drawn again because 234 is 9 times 26; keeping only 0 to
            ' 233 makes every letter equally likely after the modulo.
            Do
                oRng.GetBytes(aRandom)
            Loop While aRandom(0) >= 234
            ' 65 is the code of A, so the remainder 0 to 25 maps to the letters A to Z.
            j = 65 + (aRandom(0) Mod 26)
            sInitials = sInitials & Chr(j)
        Next i

        Return sInitials
    End Function
    ''' <summary>
    ''' Same scheme as gsGetPasswordbyLogIn, but the initials come from the first letters of the
    ''' given first and last name.
    ''' </summary>
    Public Function gsGetPasswordbyName(ByVal oClientInfo As ClientInfo, ByVal sFirstName As String, ByVal sLastName As String) As String
        Dim sInitials As String
        Dim j, i As Int32
        Dim oRng As New System.Security.Cryptography.RNGCryptoServiceProvider
        Dim aRandom(0) As Byte

        sInitials = gsCalcInitials(oClientInfo, sFirstName, sLastName)

        For i = 1 To 6
            Do
                oRng.GetBytes(aRandom)
            Loop While aRandom(0) >= 234
            j = 65 + (aRandom(0) Mod 26)
            sInitials = sInitials & Chr(j)
        Next i

        Return sInitials
    End Function
    ''' <summary>
    ''' Reports which of the named fields are empty in the current state. Returns "OK" when none is,
    ''' otherwise the empty field names joined by commas in the order given.
    ''' </summary>
    Public Function gsCheckRequiredFields(ByVal oClientInfos As ClientInfo, ByVal sFieldsCSV As String) As String
        Dim sResult As String = ""
        Dim aFields() As String
        Dim oXml As XmlDocument
        Dim sField As String
        Dim vntfld As Object

        ' An empty list needs no check and short-circuits to "OK".
        If sFieldsCSV = "" Then Return "OK"
        aFields = sFieldsCSV.Split(","c)
        oXml = New XmlDocument
        ' The check runs on the gsXml output, so field names are its element names such as
        ' UserEmail or UserCity, not property names; if that XML does not load, nothing is checked
        ' and the result is "OK".
        If oXml.loadXML(Me.gsXml) Then
            For Each vntfld In aFields
                sField = CStr(vntfld)
                ' Example: UserEmail,UserCity with only the city empty returns UserCity.
                If oXml.selectSingleNode("//" & sField).text = "" Then
                    If sResult <> "" Then sResult = sResult & ","
                    sResult = sResult & sField
                End If
            Next
        End If
        If sResult = "" Then
            Return "OK"
        Else
            Return sResult
        End If
    End Function
    ''' <summary>
    ''' Builds a mail body and passes it through the CreateEmailBody after event, returning whatever
    ''' body the handlers leave. Mail type 0 gives the welcome text with the credentials, as HTML or
    ''' plain text; any other type gives an HTML table of the stored account data for internal use.
    ''' sTitle is used only for the welcome text and sProdName fills the $1 placeholders.
    ''' </summary>
    Public Function gsCreateBody(ByVal oClientInfo As ClientInfo, ByVal sTitle As String, ByVal sLogIn As String, ByVal sPWD As String, ByVal lUserType As Int32, ByVal lMailType As Int32, ByVal bHTMLMailFormat As Boolean, ByVal sProdName As String) As String
        Dim sBody As String = ""
        Dim sPlainVersion As String
        Dim sError As String = ""
        Dim sServerName As String
        Dim sUserType As String
        Dim sProduct As String
        Dim sSubject As String

        ' The web root name appears unencoded in the internal notice's Server row.
        sServerName = SysOptions.sWebRootName(False, oClientInfo.sAppName)

        ' Contract terms in plain text, translated as a whole; only the plain-text welcome mail
        ' for lUserType 0 appends them.
        sPlainVersion = "Der Vertrag wird geschlossen mit der dorrador International GmbH, Musterstraße 1," & vbCrLf() & _
        "12345 Musterstadt, vertreten durch den Geschäftsführer Max Mustermann. Er kommt zustande, wenn" & vbCrLf() & _
        "die dorrador International GmbH dem Kunden die Registrierungsbestätigung und das" & vbCrLf() & _
        "Passwort für den Zugang zugesendet hat." & vbCrLf() & vbCrLf() & _
        "Für den Vertrag gelten die Allgemeinen Nutzungsbedingungen der dorrador International GmbH " & vbCrLf() & _
        "für die Nutzung von ASP-Diensten. Diese enthalten wichtige Informationen, u.a. zu" & vbCrLf() & vbCrLf() & _
        "-  den Merkmalen der zu erbringenden Dienstleistungen," & vbCrLf() & _
        "-  zur Laufzeit des Vertrages und den Kündigungsbedingungen," & vbCrLf() & _
        "-  zu den Einzelheiten der Zahlung und Erfüllung," & vbCrLf() & _
        "-  zu den sonstigen Kosten," & vbCrLf() & _
        "-  zu Gewährleistungsbedingungen" & vbCrLf() & _
        "-  und Leistungsvorbehalten" & vbCrLf() & vbCrLf() & _
        "Nehmen Sie die Allgemeinen Nutzungsbedingungen daher bitte unbedingt zur Kenntnis. Sie sind" & vbCrLf() & _
        "dieser E-Mail als Anlage beigefügt." & vbCrLf() & vbCrLf() & _
        "Die Anmeldung können Sie ohne Angabe von Gründen innerhalb von 2 Wochen gegenüber der Ihr" & vbCrLf() & _
        "dorrador International GmbH, Musterstraße 1, 12345 Musterstadt schriftlich" & vbCrLf() & _
        "widerrufen. Die Frist beginnt, nachdem wir Ihnen die Registrierungsbestätigung zusammen mit" & vbCrLf() & _
        "weiteren Hinweisen per E-Mail zugesandt haben. Das Widerrufsrecht erlischt, wenn wir mit der" & vbCrLf() & _
        "Ausführung der Dienstleistungen mit Ihrer Zustimmung vor Ende der Widerrufsfrist begonnen" & vbCrLf() & _
        "haben oder Sie die Ausführung selbst veranlaßt haben."
        sPlainVersion = gsTranslate(oClientInfo, sPlainVersion)
        ' Any non-zero mail type forces HTML, so the internal notice is HTML whatever the caller
        ' passed.
        If lMailType <> 0 Then bHTMLMailFormat = True
        If bHTMLMailFormat Then
            ' Opens the HTML document here; the matching closing tags are appended after both
            ' branches when HTML is used.
            sBody = "<!DOCTYPE HTML PUBLIC ""-//IETF//DTD HTML//EN""><html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1""><title>Anmeldebestätigung</title></head><body>"
        End If
        If lMailType = 0 Then
            If bHTMLMailFormat Then
                ' sTitle goes in unencoded while the login and password pass through msHtmlText,
                ' so a caller must encode the title itself if it holds user text.
                sBody = sBody & "<font face='arial' size='2'> <br>" & sTitle & "<br>" & _
                   gsTranslate(oClientInfo, "jetzt können Sie selbst erleben wie einfach und komfortabel es ist, eine webbasierte Unternehmenssoftware zu nutzen.") & "<BR><BR>" & _
                   gsTranslate(oClientInfo, "Loggen Sie sich am Besten sofort mit Ihren nachstehenden Zugangsdaten ein und testen Sie dorrador.") & "<BR><BR>" & _
                   gsTranslate(oClientInfo, "Zugang erhalten Sie über den &ldquo;Login Demo&ldquo; Button auf <a href='http://www.demo.example'>www.demo.example</a> oder direkt über: <a href='http://hosting.demo-de.example/dorrador'>Demo-Login</a> ") & "<BR><BR>" & _
                   gsTranslate(oClientInfo, "Ihre persönlichen Zugangsdaten lauten:") & _
                   "</font><BR><BR>" & _
                   "<Table>" & _
                   "<tr><td><font face='arial' size='2'>" & gsTranslate(oClientInfo, "Benutzername:") & "</font></TD><td><font face='arial' size='2'>" & msHtmlText(sLogIn) & "</font></td></tr>" & _
                   "<tr><td><font face='arial' size='2'>" & gsTranslate(oClientInfo, "Kennwort:") & "</font></td><td><font face='arial' size='2'>" & msHtmlText(sPWD) & "</font></td></tr>" & _
                   "</table>" & _
                   "<BR><HR><i>" & _
                   "<font face='arial' size='2'>" & gsTranslate(oClientInfo, "Sie benötigen Ihre Zugangskennung um sich im dorrador.Democenter anzumelden. Bitte bewahren Sie diese daher gut auf. Zum Starten der Demo klicken Sie bitte auf der Login-Seite auf 'dorrador.Start' und geben Ihren Benutzernamen und das Kennwort ein! Nach der ersten Anmeldung können Sie Ihr Kennwort verändern. Dazu rufen Sie im Menü 'Programm' den Menüpunkt 'Benutzerdaten' auf.") & "</font>" & _
                   " </i>" & "<hr><BR>" & _
                   "<font size='2' face='arial'>" & gsTranslate(oClientInfo, "Bitte beachten Sie, dass unsere Demodatenbank eine reine Testumgebung darstellt und regelmäßig bereinigt wird. Alle individuell erfassten Daten gehen dabei verloren.") & "</font>" & _
                   "<br><br>" & _
                   "<font face='arial' size='2'>" & gsTranslate(oClientInfo, "Viel Erfolg mit Ihrem neuen Service wünscht Ihnen Ihr") & "<br><br>" & _
                   "<b>dorrador Support Team</b><br><br>" & _
                   "<b>dorrador</b> International GmbH<br>" & _
                   "Service & Support<br>" & _
                   "Musterstraße 1<br>" & _
                   "12345 Musterstadt<br>" & _
                   "Internet: <a href='http://www.demo.example'>www.demo.example</a><br>" & _
                   "E-Mail : <a href='mailto:support@demo.example'>support@demo.example</a> <br>" & _
                   gsTranslate(oClientInfo, "Telefon:") & " +49(0)30 1234 5670<br>" & _
                   gsTranslate(oClientInfo, "Telefax:") & " +49(0)30 1234 5679</font>" & _
                   "<br><font face='arial' size='1'>" & gsTranslate(oClientInfo, "(*) nur innerhalb der Geschäftszeiten: Montag-Freitag 9.00-17.00 Uhr") & "</font>" & _
                   "<br><font face='arial' size='1'>" & _
                   "<u>" & gsTranslate(oClientInfo, "Geschäftsführung:") & "</u><br>" & _
                   "Max Mustermann<br>" & _
                   "AG Musterstadt - HR B 00000<br>" & _
                   "USt-ID: DE 000 000 000<br>" & _
                   "</font>" & _
                   "<font size='1' face='arial' color='red'>dorrador.my software</font><br>"
            Else
                If lUserType = 0 Then
                    ' The translation keys contain non-breaking spaces from ChrW(160), so
                    ' translation entries have to match those characters exactly before $1 is
                    ' replaced by sProdName.
                    sSubject = Replace(gsTranslate(oClientInfo, "wir bedanken uns, daß" & ChrW(160) & "Sie sich für $1 entschieden haben."), "$1", sProdName, True) & vbCrLf()
                Else
                    sSubject = Replace(gsTranslate(oClientInfo, "wir bedanken uns, daß" & ChrW(160) & "Sie sich dafür" & ChrW(160) & "entschieden haben, $1 zu testen."), "$1", sProdName, True) & vbCrLf()
                End If
                ' Plain-text credentials are inserted as they are, with no encoding, since the
                ' mail is not HTML.
                sBody = sBody & sTitle & vbCrLf() & sSubject & _
                   gsTranslate(oClientInfo, "Hier sind Ihre Zugangsdaten:") & vbCrLf() & vbCrLf() & _
                   gsTranslate(oClientInfo, "Benutzername:") & sLogIn & vbCrLf() & _
                   gsTranslate(oClientInfo, "Kennwort:") & sPWD & vbCrLf() & vbCrLf() & _
                   Replace(gsTranslate(oClientInfo, "Bitte bewahren Sie die Daten gut auf, Sie benötigen sie, um sich bei $1 anzumelden."), "$1", sProdName, True) & vbCrLf() & _
                   Replace(gsTranslate(oClientInfo, "Um $1 zu benutzen, wählen Sie auf der Startseite 'Direkt-LogIn' und geben Sie Benutzernamen und Kennwort ein!"), "$1", sProdName, True) & vbCrLf() & _
                   gsTranslate(oClientInfo, "Nach der ersten Anmeldung sollten Sie Ihr Kennwort ändern, rufen Sie dazu im Menü 'Programm' den Menüpunkt 'Benutzerdaten' auf.") & vbCrLf() & vbCrLf() & _
                   "Viel Erfolg mit Ihrem neuen Service wünscht Ihnen Ihr" & vbCrLf() & vbCrLf() & _
                   "dorrador Support" & vbCrLf() & vbCrLf() & _
                   "dorrador International GmbH" & vbCrLf() & _
                   "Musterstraße 1" & vbCrLf() & _
                   "12345 Musterstadt" & vbCrLf() & _
                   "Internet: www.demo.example" & vbCrLf() & _
                   "E-Mail: support@demo.example" & vbCrLf() & _
                   "Telefon: +49(0)30 1234 5670" & vbCrLf() & _
                   "Telefax: +49(0)30 1234 5679" & vbCrLf() & _
                   "Geschäftsführung:" & vbCrLf() & _
                   "Max Mustermann" & vbCrLf() & _
                   "AG Musterstadt - HR B 00000" & vbCrLf() & _
                   "USt-ID: DE 000 000 000" & vbCrLf() & _
                   "dorrador.my software" & vbCrLf()
                ' Demo users get the note that the shared demo database is reset regularly and
                ' entered data is lost.
                If lUserType = 1 Then
                    sBody = sBody & vbCrLf() & _
                            "----" & vbCrLf() & _
                            gsTranslate(oClientInfo, "Hinweis: Bitte beachten Sie, dass die Demodatenbank allen Interessenten zur Verfügung steht.") & vbCrLf() & _
                            gsTranslate(oClientInfo, "Sie wird außerdem regelmäßig erneuert und so gehen Ihre erfassten Daten verloren.")
                End If
                ' Only lUserType 0 receives the translated contract terms built above.
                If lUserType = 0 Then
                    sBody = sBody & vbCrLf() & _
                                     "----" & vbCrLf() & _
                                     gsTranslate(oClientInfo, "Es folgen die Vertragsbedingungen:") & vbCrLf() & vbCrLf() & _
                                     sPlainVersion
                End If
            End If

        Else
            'Get Userinterestyp from tsuseraccount data
            sUserType = glGetDBValue(oClientInfo, "UserInterestType", "tsUserAccountData", "UserLogin=" & gsStr2Sql(sLogIn) & " AND UserAccountCreated=1", -1, PublicEnums.wfEnumDataSources.wfSysData)
            ' The interest type is read from the account row of this login with
            ' UserAccountCreated=1; -1 is the fallback when no such row exists, printed as the
            ' no-answer label. Example: stored 2 shows the Partner label, stored 7 shows 7.
            Select Case sUserType
                Case UserInterestTypes.mlUser
                    sProduct = gsTranslate(oClientInfo, "Anwender")
                Case UserInterestTypes.mlPartner
                    sProduct = gsTranslate(oClientInfo, "Partner")
                Case -1
                    sProduct = gsTranslate(oClientInfo, "keine Angabe")
                Case Else
                    sProduct = sUserType
            End Select
            ' One table row per value; user-entered text is encoded with msHtmlText, while the
            ' server name and type label are inserted as they are. The language comes from the
            ' stored account row with D as fallback, and the sector name from the main data.
            sBody = sBody & "<TABLE>" & _
                    "<TR>" & _
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Produkt:") & "&nbsp;" & msHtmlText(sProdName) & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Benutzerkennung:") & "&nbsp;" & msHtmlText(sLogIn) & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Server:") & "&nbsp;" & sServerName & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Interessententyp:") & "&nbsp;" & sProduct & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Sprache:") & "&nbsp;" & msHtmlText(gsGetDBValue(oClientInfo, "UserLanguage", "tsUserAccountData", "UserLogin=" & gsStr2Sql(sLogIn) & " AND UserAccountCreated=1", "D", PublicEnums.wfEnumDataSources.wfSysData)) & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Systempartner:") & "&nbsp;" & msHtmlText(oMember.sProp("Systempartner", "")) & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Firma:") & "&nbsp;" & msHtmlText(sCompany) & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Position:") & "&nbsp;" & msHtmlText(sPosition) & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "<TR>" &
                    "<TD>" &
                    gsTranslate(oClientInfo, "Anrede:") & "&nbsp;" & msHtmlText(sUserTitle) & _
                    "</TD>" & _
                    "<TD></TD>" &
                    "</TR>" &
                    "<TR>" &
                    "<TD>" &
                    gsTranslate(oClientInfo, "Titel:") & "&nbsp;" & msHtmlText(oMember.sProp("UserProfession", "")) &
                    "</TD>" & _
                    "<TD></TD>" &
                    "</TR>" &
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Vorname:") & "&nbsp;" & msHtmlText(sFirstName) & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Nachname:") & "&nbsp;" & msHtmlText(sLastName) & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Strasse:") & "&nbsp;" & msHtmlText(sStreet) & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Plz:") & "&nbsp;" & msHtmlText(sPostalCode) & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Stadt:") & "&nbsp;" & msHtmlText(sCity) & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Land:") & "&nbsp;" & msHtmlText(sCountry) & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Email:") & "&nbsp;" & msHtmlText(sEmail) & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Username:") & "&nbsp;" & msHtmlText(sUserID) & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Webseite:") & "&nbsp;" & msHtmlText(sWebsite) & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Telefon:") & "&nbsp;" & msHtmlText(sUserPhone) & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Branche:") & "&nbsp;" & msHtmlText(gsGetDBValue(oClientInfo, "SectorName", "tdIndustrySectors", "SectorID=" & lUserIndustrySectorID, "", PublicEnums.wfEnumDataSources.wfMaindata)) & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "<TR>" & _
                    "<TD>" & _
                    gsTranslate(oClientInfo, "Aufmerksam geworden durch:") & "&nbsp;" & msHtmlText(sWhoPointedTo) & _
                    "</TD>" & _
                    "<TD></TD>" & _
                    "</TR>" & _
                    "</TABLE>"
        End If
        ' Closes the document opened at the start whenever HTML was used, including the forced
        ' HTML of mail type 1.
        If bHTMLMailFormat Then
            sBody = sBody & "</body></html>"
        End If
        Dim oDO As DynamicObject
        oDO = New DynamicObject
        ' Handlers receive this object and the built body, and may replace the body before it is
        ' returned.
        oDO.Prop("DemoUser") = Me
        oDO.Prop("Body") = sBody
        ' On handler failure the error is recorded in oClientInfo.oErrors and its text is returned
        ' in place of a body.
        If Not gbRaiseAfterEventObject(oClientInfo, "DemoUser", "CreateEmailBody", "", oDO, sError) Then
            oClientInfo.oErrors.bAdd(0, sError, "", PublicEnums.wfEnumErrorTypes.wfineError, 0)
            Return sError
        End If
        ' The body is read back from the container, so a handler's replacement wins; an empty
        ' string is passed as the fallback argument.
        sBody = oDO.sProp("Body", "")
        Return sBody
    End Function
    ''' <summary>
    ''' Sends one mail through EmailClient. Mail type 0 goes from the configured welcome sender to
    ''' sEmail with a fixed blind copy; any other type goes from sEmail to the configured account
    ''' address. A SendMail before event may rewrite sender, recipient, subject and body, and any
    ''' exception is logged without reaching the caller.
    ''' </summary>
    Public Sub gSendMail(ByVal oClientInfo As ClientInfo, ByVal sEmail As String, ByVal sSubject As String, ByVal sBody As String, ByVal bHTMLFormat As Boolean, ByVal lMailType As Int32)
        Dim oEmail As EmailClient
        Dim sFrom As String
        Dim sTo As String
        Dim sReply As String
        Dim oDO As DynamicObject

        oEmail = New EmailClient
        sReply = ""
        Try
            If lMailType = 0 Then
                'send mail to new user
                sFrom = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='EMail_Welcome'", "", PublicEnums.wfEnumDataSources.wfSysData)
                If sFrom = "" Then
                    sFrom = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='EMail_Abo'", "abo@demo-de.example", PublicEnums.wfEnumDataSources.wfSysData)
                End If
                sReply = "abo@demo.example"
                sTo = sEmail
            Else
                'send mail to dorrador
                sFrom = sEmail
                ' For internal mail the user's address is the sender, so replies from the support
                ' side go straight to the user.
                sTo = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='EMail_UserAccounts'", "support@demo-de.example", PublicEnums.wfEnumDataSources.wfSysData)
            End If

            With oEmail
                ' The format flag only switches the EmailClient body format; the body text is
                ' taken as built by the caller.
                If bHTMLFormat Then
                    .lMailFormat = wfEnumBodyFormat.wfMailHTML
                Else
                    .lMailFormat = wfEnumBodyFormat.wfMailText
                End If
                oDO = New DynamicObject
                oDO.Prop("From") = sFrom
                oDO.Prop("To") = sTo
                oDO.Prop("Subject") = sSubject
                oDO.Prop("Body") = sBody
                oDO.Prop("MailType") = lMailType
                ' The return value is not checked, so a failing handler does not stop the send;
                ' the values left in the container are used below.
                gbRaiseBeforeEventObject(oClientInfo, "DemoUser", "SendMail", "", oDO)
                ' Values are read back after the event, so sender, recipient, subject and body can
                ' all be replaced by handlers before sending.
                sFrom = oDO.sProp("From", "")
                sTo = oDO.sProp("To", "")
                sSubject = oDO.sProp("Subject", "")
                sBody = oDO.sProp("Body", "")
                .sFrom = sFrom
                .sTo = sTo
                .sSubject = sSubject
                .sBody = sBody
                ' The blind copy is set only for welcome mails; for other types sReply stays
                ' empty.
                .sBCC = sReply
                .bSend(oClientInfo)
            End With
        Catch exc As Exception
            ' Failures are only logged; gsAddNewDemoUser continues as if the mail had been sent.
            oClientInfo.LogSysEvent("ASPRegistration.gSendMail:" & exc.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the DlgParams XML that bTransferLead sends to a partner, describing one address with
    ''' its lookups, contacts, prospect, sales opportunities, lead, business links and competitors.
    ''' Each section wraps the gsRecord2Xml output of one query in its own element, and every
    ''' recordset is closed after use. Per-record loops wrap each row in RECORD followed by its ID,
    ''' such as RECORD42.
    ''' </summary>
    Private Shared Function msGetAddressXML(ByVal oClientInfo As ClientInfo, ByVal lAddressID As Int32) As String
        Dim oRs As Recordset
        Dim oRsProspect As Recordset
        Dim oRsContact As Recordset
        Dim oRsMarketingAttributes As Recordset
        Dim oRsAddressGroup As Recordset
        Dim oRsContactGroups As Recordset
        Dim oRsContactTitles As Recordset
        Dim oRsContactDepartments As Recordset
        Dim oRsContactPositions As Recordset
        Dim oRsContactProfessions As Recordset
        Dim oRsSalesOpp As Recordset
        Dim oRsContactOpp As Recordset
        Dim oRsSalesOppAddress As Recordset
        Dim oRsLeadSource As Recordset
        Dim oRsLeadState As Recordset
        Dim oRsContactComp As Recordset
        Dim oRsCompetitor As Recordset
        Dim oRsSalesMarketingAttribute As Recordset
        Dim oRsSalesMarketingAttributeAddressGroup As Recordset
        Dim oRsSalesMarketingAttributeSalesPhase As Recordset
        Dim lContactID As Int32
        Dim sQuery As String
        Dim lLeadID As Int32
        Dim lCompetitorID As Int32
        Dim sPartnerReference As String
        Dim sSalesMarketingAttributeSalesPhase As String
        Dim sSalesMarketingAttribute As String
        Dim sLeadMarketingAttributeAddressGroup As String
        Dim sLeadMarketingAttribute As String
        Dim sSalesContacts As String
        Dim sProspectCompetitor As String
        Dim lContactOppID As Int32
        Dim sContactProfessions As String
        Dim sContactDepartments As String
        Dim lContactCompID As Int32
        Dim sContactGroups As String
        Dim sContactPositions As String
        Dim sContactTitles As String
        Dim sProspect As String
        Dim lPackageID As Int32
        Dim sUserData As String
        Dim lIndustryCount As Int32
        Dim sIndustrylist As String
        Dim sContactAddrTitles As String
        Dim sLeadSource As String
        Dim sLeadState As String
        Dim sSalesOpp As String
        Dim sSalesOppAddress As String
        Dim sProspectCollection As String
        Dim sContactCollection As String
        Dim sSalesOppCollection As String

        ' Uses the lead of this address, or 0 when none exists; only the business-link query
        ' depends on it.
        lLeadID = glGetDBValue(oClientInfo, "LeadID", "tdLeads", "AddressID=" & lAddressID, 0, PublicEnums.wfEnumDataSources.wfMaindata)
        ' Join of addresses to their marketing attribute; reused later for each competitor's
        ' address with a different AddressID filter.
        sQuery = " tdMarketingAttributes MA INNER JOIN " & _
                 " tdAddresses A ON MA.AttributeName = A.MarketingAttribute"


        ' Each join string below is paired with a column list and a filter when read; the aliases
        ' used in those filters, such as A, C, L or SO, must match the ones defined here.
        sPartnerReference = "tdAddressGroups AG INNER JOIN " & _
                            " tdAddresses A ON AG.AddressGroupName = A.AddressGroup "


        sSalesMarketingAttribute = "tdAddressSources ASS INNER JOIN " & _
                            " tdAddresses A ON ASS.AddressSourceName = A.AdressSource "

        sContactGroups = "tdContacts C INNER JOIN " & _
                           " tdContactGroups CG ON C.ContactGroup = CG.ContactGroupName "

        sContactTitles = " tdContactTitles CT INNER JOIN " & _
                         " tdContacts C ON CT.ContactTitleName = C.ContactTitle "

        sContactAddrTitles = " tdAddressTitles AT INNER JOIN " & _
                             " tdContacts C ON AT.TitleID = C.AddrTitle "

        sContactPositions = " tdContacts C INNER JOIN " & _
                  " tdContactPositions CP ON C.Position = CP.ContactPositionName "

        sContactDepartments = " tdContactDepartments CD INNER JOIN " & _
                              " tdContacts C ON CD.ContactDepartmentName = C.Department "

        sContactProfessions = "tdContacts C INNER JOIN " & _
                              " tdContactProfessions CP ON C.Profession = CP.ContactProfessionName "

        sLeadSource = "tdLeads L INNER JOIN " & _
                      " tdLeadSources LS ON L.LeadSource = LS.SourceID "

        sLeadState = " tdLeadStates LS INNER JOIN " & _
                     " tdLeads L ON LS.StateID = L.LeadState "

        sSalesOpp = " tdSalesOpportunities SO INNER JOIN " & _
                    " tdSalesOpportunityRatings SOR ON SO.OpportunityRating = SOR.RatingID INNER JOIN " & _
                    " tdLeads L ON SO.OpportunityID = L.OpportunityID "

        sSalesOppAddress = " tdSalesOpportunities SO INNER JOIN " & _
                           " tdLeads L ON SO.OpportunityID = L.OpportunityID INNER JOIN " & _
                           " tdAddresses A ON SO.AddressID = A.AddressID "

        sLeadMarketingAttribute = " tdLeads L INNER JOIN " & _
                                  " tdSalesOpportunities SO ON L.OpportunityID = SO.OpportunityID INNER JOIN " & _
                                  " tdAddresses A ON SO.AddressID = A.AddressID INNER JOIN " & _
                                  " tdMarketingAttributes MA ON A.MarketingAttribute = MA.AttributeName "

        sLeadMarketingAttributeAddressGroup = " tdLeads L INNER JOIN " & _
                                              " tdSalesOpportunities SO ON L.OpportunityID = SO.OpportunityID INNER JOIN " & _
                                              " tdAddresses A ON SO.AddressID = A.AddressID INNER JOIN " & _
                                              " tdAddressGroups AG ON A.AddressGroup = AG.AddressGroupName "

        sSalesMarketingAttributeSalesPhase = "  tdSalesOpportunities SO INNER JOIN " & _
                                             " tdLeads L ON SO.OpportunityID = L.OpportunityID INNER JOIN " & _
                                             " tdSalesOpportunitySalesPhases SOSP ON SO.SalesPhaseID = SOSP.PhaseID "

        sSalesContacts = " tdLeads L INNER JOIN " & _
                         " tdSalesOpportunities SO ON L.OpportunityID = SO.OpportunityID INNER JOIN " & _
                         " tdContacts C ON SO.AddressID = C.AddressID "

        sProspectCompetitor = "tdLeads L INNER JOIN " & _
                              " tdLeadCompetitors LC ON L.LeadID = LC.LeadID INNER JOIN " & _
                              " tdCompetitors C ON LC.CompetitorID = C.CompetitorID  "

        sProspect = "tdProspects P INNER JOIN tdAddresses A ON P.AddressID = A.AddressID "

        ' Parameter erzeugen
        sProspectCollection = "P.ProspectID , P.AddressID, P.ProspectNumber, P.MatchcodeAdd, P.ProspectGroup, P.Representative, P.ProspectSource, P.Division, P.TemplateCustomer"

        ' Column list for the competitor query, combining competitor fields with the
        ' lead-competitor text fields.
        sContactCollection = " C.AddressID, C.MatchcodeAdd, C.CompetitorID, C.CompetitorNumber,  LC.DescText, LC.MemoText, LC.PriceText, LC.ProductText, LC.BenefitText, LC.PenaltyText"

        sSalesOppCollection = " SO.OpportunityID, SO.OpportunityDesc, SO.OpportunityDescText, SO.OrderSum, " & _
                              " SO.CurrUnit, SO.CreationDate, SO.OpportunityDate, SO.OrderID, SO.OpportunityRating, SO.DivisionNr, " & _
                              " SO.OrderSumInternal, SO.Completed, SO.AddressID, SO.RepresentativeID, SO.CustomerID, " & _
                              " SO.SalesPhaseID, SO.SalesContactID, SO.ReferenceAddressID, SOR.RatingDesc, SOR.RatingValue "


        ' RecordSet für die Params
        sUserData = "<DlgParams>" & vbCrLf & _
                     "<RecordAddress>" & vbCrLf
        ' The address record itself comes first, before the lookup sections built from the join
        ' strings.
        oRs = grsGetDBRecordset(oClientInfo, "*", "tdAddresses", "AddressID=" & lAddressID, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
        sUserData = sUserData & gsRecord2Xml(oRs, True)
        oRs.Close()
        sUserData = sUserData & "</RecordAddress>" & vbCrLf

        ' Neu hinzugefügte Zweige
        sUserData = sUserData & "<RecordMarketingAttributes>" & vbCrLf
        oRsMarketingAttributes = grsGetDBRecordset(oClientInfo, "MA.AttributeName,MA.AttributeDesc", sQuery, "A.AddressID=" & lAddressID, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
        sUserData = sUserData & gsRecord2Xml(oRsMarketingAttributes, True)
        oRsMarketingAttributes.Close()
        sUserData = sUserData & "</RecordMarketingAttributes>" & vbCrLf


        sUserData = sUserData & "<RecordAddressGroup>" & vbCrLf
        oRsAddressGroup = grsGetDBRecordset(oClientInfo, "AG.AddressGroupName,AG.AddressGroupDesc", sPartnerReference, "A.AddressID=" & lAddressID, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
        sUserData = sUserData & gsRecord2Xml(oRsAddressGroup, True)
        oRsAddressGroup.Close()
        sUserData = sUserData & "</RecordAddressGroup>" & vbCrLf

        sUserData = sUserData & "<RecordAddressSource>" & vbCrLf
        oRsAddressGroup = grsGetDBRecordset(oClientInfo, "ASS.AddressSourceName,ASS.AddressSourceDesc", sSalesMarketingAttribute, "A.AddressID=" & lAddressID, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
        sUserData = sUserData & gsRecord2Xml(oRsAddressGroup, True)
        oRsAddressGroup.Close()
        sUserData = sUserData & "</RecordAddressSource>" & vbCrLf

        ' End neu hinzugefügte Zweige

        sUserData = sUserData & "<RecordContacts>"
        ' Each contact of the address gets its own RECORD element holding the contact row followed
        ' by its group, address title, title, position, department and profession lookups.
        oRsContact = grsGetDBRecordset(oClientInfo, "*", "tdContacts", "AddressID=" & lAddressID, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
        Do While Not oRsContact.EOF
            lContactID = oRsContact.Item("ContactID").lValue
            sUserData = sUserData & "<RECORD" & lContactID & ">"
            sUserData = sUserData & gsRecord2Xml(oRsContact, True)

            sUserData = sUserData & "<RecordContactGroups>" & vbCrLf
            oRsContactGroups = grsGetDBRecordset(oClientInfo, "CG.ContactGroupName, CG.ContactGroupDesc", sContactGroups, "AddressID=" & lAddressID & " AND ContactID=" & oRsContact.Item("ContactID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
            sUserData = sUserData & gsRecord2Xml(oRsContactGroups, True)
            oRsContactGroups.Close()
            sUserData = sUserData & "</RecordContactGroups>" & vbCrLf

            sUserData = sUserData & "<RecordContactAddrTitles>" & vbCrLf
            oRsContactTitles = grsGetDBRecordset(oClientInfo, "AT.TitleID", sContactAddrTitles, "AddressID=" & lAddressID & " AND ContactID=" & oRsContact.Item("ContactID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
            sUserData = sUserData & gsRecord2Xml(oRsContactTitles, True)
            oRsContactTitles.Close()
            sUserData = sUserData & "</RecordContactAddrTitles>" & vbCrLf

            sUserData = sUserData & "<RecordContactTitles>" & vbCrLf
            oRsContactTitles = grsGetDBRecordset(oClientInfo, "CT.ContactTitleName, CT.ContactTitleDesc", sContactTitles, "AddressID=" & lAddressID & " AND ContactID=" & oRsContact.Item("ContactID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
            sUserData = sUserData & gsRecord2Xml(oRsContactTitles, True)
            oRsContactTitles.Close()
            sUserData = sUserData & "</RecordContactTitles>" & vbCrLf

            sUserData = sUserData & "<RecordContactPositions>" & vbCrLf
            oRsContactPositions = grsGetDBRecordset(oClientInfo, "CP.ContactPositionName, CP.ContactPositionDesc", sContactPositions, "AddressID=" & lAddressID & " AND ContactID=" & oRsContact.Item("ContactID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
            sUserData = sUserData & gsRecord2Xml(oRsContactPositions, True)
            oRsContactPositions.Close()
            sUserData = sUserData & "</RecordContactPositions>" & vbCrLf

            sUserData = sUserData & "<RecordContactDepartments>" & vbCrLf
            oRsContactDepartments = grsGetDBRecordset(oClientInfo, "CD.ContactDepartmentName, CD.ContactDepartmentDesc", sContactDepartments, "AddressID=" & lAddressID & " AND ContactID=" & oRsContact.Item("ContactID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
            sUserData = sUserData & gsRecord2Xml(oRsContactDepartments, True)
            oRsContactDepartments.Close()
            sUserData = sUserData & "</RecordContactDepartments>" & vbCrLf

            sUserData = sUserData & "<RecordContactProfessions>" & vbCrLf
            oRsContactProfessions = grsGetDBRecordset(oClientInfo, " CP.ContactProfessionName, CP.ContactProfessionDesc", sContactProfessions, "AddressID=" & lAddressID & " AND ContactID=" & oRsContact.Item("ContactID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
            sUserData = sUserData & gsRecord2Xml(oRsContactProfessions, True)
            oRsContactProfessions.Close()
            sUserData = sUserData & "</RecordContactProfessions>" & vbCrLf

            sUserData = sUserData & "</RECORD" & lContactID & ">" & vbCrLf
            oRsContact.MoveNext()
        Loop
        sUserData = sUserData & "</RecordContacts>" & vbCrLf
        oRsContact.Close()

        'Prospect
        sUserData = sUserData & "<RecordProspect>" & vbCrLf
        ' Prospect columns come from the join with tdAddresses, filtered to this address.
        oRsProspect = grsGetDBRecordset(oClientInfo, sProspectCollection, sProspect, "P.AddressID=" & lAddressID, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
        sUserData = sUserData & gsRecord2Xml(oRsProspect, True)
        oRsProspect.Close()
        sUserData = sUserData & "</RecordProspect>" & vbCrLf

        '' userdata
        lPackageID = 1 'or 1,2,3
        ' The UserData block is fixed: PackageID 1 and an empty IndustrySector list, independent
        ' of the address.
        lIndustryCount = 1
        sIndustrylist = ""
        sUserData = sUserData & "<UserData>" & vbCrLf
        sUserData = sUserData & "<RECORD>" & vbCrLf
        sUserData = sUserData & "<PackageID>" & lPackageID & "</PackageID>" & vbCrLf
        sUserData = sUserData & "<IndustrySector>" & sIndustrylist & "</IndustrySector>" & vbCrLf
        sUserData = sUserData & "</RECORD>" & vbCrLf
        sUserData = sUserData & "</UserData>" & vbCrLf

        sUserData = sUserData & "<RecordSalesOpportunity>" & vbCrLf
        ' The sales opportunity sections are reached through leads on this address, so an address
        ' without a lead contributes empty sections.
        oRsSalesOpp = grsGetDBRecordset(oClientInfo, sSalesOppCollection, sSalesOpp, "L.AddressID=" & lAddressID, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
        sUserData = sUserData & gsRecord2Xml(oRsSalesOpp, True)
        oRsSalesOpp.Close()
        sUserData = sUserData & "</RecordSalesOpportunity>" & vbCrLf

        sUserData = sUserData & "<RecordSalesOpportunityAddress>" & vbCrLf
        oRsSalesOppAddress = grsGetDBRecordset(oClientInfo, "A.*", sSalesOppAddress, "L.AddressID=" & lAddressID, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
        sUserData = sUserData & gsRecord2Xml(oRsSalesOppAddress, True)
        oRsSalesOppAddress.Close()
        sUserData = sUserData & "</RecordSalesOpportunityAddress>" & vbCrLf

        sUserData = sUserData & "<RecordSalesOpportunityMarketingAttributes>" & vbCrLf
        oRsSalesMarketingAttribute = grsGetDBRecordset(oClientInfo, "MA.AttributeName,MA.AttributeDesc", sLeadMarketingAttribute, "L.AddressID=" & lAddressID, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
        sUserData = sUserData & gsRecord2Xml(oRsSalesMarketingAttribute, True)
        oRsSalesMarketingAttribute.Close()
        sUserData = sUserData & "</RecordSalesOpportunityMarketingAttributes>" & vbCrLf

        sUserData = sUserData & "<RecordSalesOpportunityAddressGroup>" & vbCrLf
        oRsSalesMarketingAttributeAddressGroup = grsGetDBRecordset(oClientInfo, "AG.AddressGroupName,AG.AddressGroupDesc", sLeadMarketingAttributeAddressGroup, "L.AddressID=" & lAddressID, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
        sUserData = sUserData & gsRecord2Xml(oRsSalesMarketingAttributeAddressGroup, True)
        oRsSalesMarketingAttributeAddressGroup.Close()
        sUserData = sUserData & "</RecordSalesOpportunityAddressGroup>" & vbCrLf

        sUserData = sUserData & "<RecordSalesOpportunitySalesPhase>" & vbCrLf
        oRsSalesMarketingAttributeSalesPhase = grsGetDBRecordset(oClientInfo, "SOSP.PhaseDesc,SOSP.PhaseValue,SOSP.PhaseRatingValue", sSalesMarketingAttributeSalesPhase, "L.AddressID=" & lAddressID, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
        sUserData = sUserData & gsRecord2Xml(oRsSalesMarketingAttributeSalesPhase, True)
        oRsSalesMarketingAttributeSalesPhase.Close()
        sUserData = sUserData & "</RecordSalesOpportunitySalesPhase>" & vbCrLf

        sUserData = sUserData & "<RecordContactsOpp>"
        ' Contacts here belong to the opportunity's address; their lookups filter only on the
        ' contact ID.
        oRsContactOpp = grsGetDBRecordset(oClientInfo, "C.*", sSalesContacts, "L.AddressID=" & lAddressID, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
        Do While Not oRsContactOpp.EOF
            lContactOppID = oRsContactOpp.Item("ContactID").lValue
            sUserData = sUserData & "<RECORD" & lContactOppID & ">"
            sUserData = sUserData & gsRecord2Xml(oRsContactOpp, True)

            sUserData = sUserData & "<RecordContactGroupsOpp>" & vbCrLf
            oRsContactGroups = grsGetDBRecordset(oClientInfo, "CG.ContactGroupName, CG.ContactGroupDesc", sContactGroups, "C.ContactID=" & oRsContactOpp.Item("ContactID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
            sUserData = sUserData & gsRecord2Xml(oRsContactGroups, True)
            oRsContactGroups.Close()
            sUserData = sUserData & "</RecordContactGroupsOpp>" & vbCrLf

            sUserData = sUserData & "<RecordContactTitlesOpp>" & vbCrLf
            oRsContactTitles = grsGetDBRecordset(oClientInfo, "CT.ContactTitleName, CT.ContactTitleDesc", sContactTitles, "C.ContactID=" & oRsContactOpp.Item("ContactID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
            sUserData = sUserData & gsRecord2Xml(oRsContactTitles, True)
            oRsContactTitles.Close()
            sUserData = sUserData & "</RecordContactTitlesOpp>" & vbCrLf

            sUserData = sUserData & "<RecordContactPositionsOpp>" & vbCrLf
            oRsContactPositions = grsGetDBRecordset(oClientInfo, "CP.ContactPositionName, CP.ContactPositionDesc", sContactPositions, "C.ContactID=" & oRsContactOpp.Item("ContactID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
            sUserData = sUserData & gsRecord2Xml(oRsContactPositions, True)
            oRsContactPositions.Close()
            sUserData = sUserData & "</RecordContactPositionsOpp>" & vbCrLf

            sUserData = sUserData & "<RecordContactDepartmentsOpp>" & vbCrLf
            oRsContactDepartments = grsGetDBRecordset(oClientInfo, "CD.ContactDepartmentName, CD.ContactDepartmentDesc", sContactDepartments, "C.ContactID=" & oRsContactOpp.Item("ContactID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
            sUserData = sUserData & gsRecord2Xml(oRsContactDepartments, True)
            oRsContactDepartments.Close()
            sUserData = sUserData & "</RecordContactDepartmentsOpp>" & vbCrLf

            sUserData = sUserData & "<RecordContactProfessionsOpp>" & vbCrLf
            oRsContactProfessions = grsGetDBRecordset(oClientInfo, " CP.ContactProfessionName, CP.ContactProfessionDesc", sContactProfessions, "C.ContactID=" & oRsContactOpp.Item("ContactID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
            sUserData = sUserData & gsRecord2Xml(oRsContactProfessions, True)
            oRsContactProfessions.Close()
            sUserData = sUserData & "</RecordContactProfessionsOpp>" & vbCrLf

            sUserData = sUserData & "</RECORD" & lContactOppID & ">" & vbCrLf
            oRsContactOpp.MoveNext()
        Loop
        sUserData = sUserData & "</RecordContactsOpp>" & vbCrLf
        oRsContactOpp.Close()

        'LeadSource
        sUserData = sUserData & "<RecordLeadSource>" & vbCrLf
        oRsLeadSource = grsGetDBRecordset(oClientInfo, "LS.SourceID, LS.SourceDesc", sLeadSource, "L.AddressID=" & lAddressID, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
        sUserData = sUserData & gsRecord2Xml(oRsLeadSource, True)
        oRsLeadSource.Close()
        sUserData = sUserData & "</RecordLeadSource>" & vbCrLf

        'LeadState
        sUserData = sUserData & "<RecordLeadState>" & vbCrLf
        oRsLeadState = grsGetDBRecordset(oClientInfo, "LS.StateID, LS.StateDesc", sLeadState, "L.AddressID=" & lAddressID, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
        sUserData = sUserData & gsRecord2Xml(oRsLeadState, True)
        oRsLeadState.Close()
        sUserData = sUserData & "</RecordLeadState>" & vbCrLf

        'Lead
        sUserData = sUserData & "<RecordLead>" & vbCrLf
        oRs = grsGetDBRecordset(oClientInfo, "*", "tdLeads", "AddressID=" & lAddressID, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
        sUserData = sUserData & gsRecord2Xml(oRs, True)
        oRs.Close()
        sUserData = sUserData & "</RecordLead>" & vbCrLf

        'Lead-Business-Links
        sUserData = sUserData & "<RecordLeadBusinessLinks>" & vbCrLf
        ' Vorsichtig, was soll wann zurückfliessen?
        oRs = grsGetDBRecordset(oClientInfo, "*", "tdLeadBusinessLinks", "InternalAddressID=" & lAddressID & " AND InternalLeadID=" & lLeadID, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
        ' Only the first business-link row is adjusted; when none exists the section stays empty.
        If Not oRs.EOF Then
            Dim lParentPartnerID As Int32
            Dim sPartnerRefNumber As String
            lParentPartnerID = oRs.Item("InternalPartnerID").lValue
            sPartnerRefNumber = ""
            If lParentPartnerID <> 0 Then
                sPartnerRefNumber = gsGetDBValue(oClientInfo, "ReferenceNumber", "tdPartners", "PartnerID=" & lParentPartnerID, "", PublicEnums.wfEnumDataSources.wfMaindata)
            End If
            If sPartnerRefNumber <> "" Then
                ' The local partner ID is replaced by the partner's reference number, but only
                ' when the partner ID is non-zero and a reference number exists.
                oRs.Item("InternalPartnerID").Value = sPartnerRefNumber
            End If
            sUserData = sUserData & gsRecord2Xml(oRs, True)
        End If
        oRs.Close()
        sUserData = sUserData & "</RecordLeadBusinessLinks>" & vbCrLf

        'Lead-Competitors
        sUserData = sUserData & "<RecordLeadCompetitors>"
        ' Each competitor of the lead gets a RECORD element with its address, that address's
        ' contacts and their lookups, its address group and its marketing attribute.
        oRsCompetitor = grsGetDBRecordset(oClientInfo, sContactCollection, sProspectCompetitor, "L.AddressID=" & lAddressID, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
        Do While Not oRsCompetitor.EOF
            lCompetitorID = oRsCompetitor.Item("CompetitorID").lValue
            sUserData = sUserData & "<RECORD" & lCompetitorID & ">"
            sUserData = sUserData & gsRecord2Xml(oRsCompetitor, True)

            ' Wahrscheinlich gibt es den Zweig schon bei den normalen Adressen? 
            sUserData = sUserData & "<RecordLeadCompetitorsAddress>" & vbCrLf
            oRs = grsGetDBRecordset(oClientInfo, "*", "tdAddresses", "AddressID=" & oRsCompetitor.Item("AddressID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
            sUserData = sUserData & gsRecord2Xml(oRs, True)
            ' Kontakte des Mitbewerbers
            sUserData = sUserData & "<RecordContactsComp>"
            oRsContactComp = grsGetDBRecordset(oClientInfo, "*", "tdContacts", "AddressID=" & oRsCompetitor.Item("AddressID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
            Do While Not oRsContactComp.EOF
                lContactCompID = oRsContactComp.Item("ContactID").lValue
                sUserData = sUserData & "<RECORD" & lContactCompID & ">"
                sUserData = sUserData & gsRecord2Xml(oRsContactComp, True)

                sUserData = sUserData & "<RecordContactGroupsComp>" & vbCrLf
                oRsContactGroups = grsGetDBRecordset(oClientInfo, "CG.ContactGroupName, CG.ContactGroupDesc", sContactGroups, "C.ContactID=" & oRsContactComp.Item("ContactID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
                sUserData = sUserData & gsRecord2Xml(oRsContactGroups, True)
                oRsContactGroups.Close()
                sUserData = sUserData & "</RecordContactGroupsComp>" & vbCrLf

                sUserData = sUserData & "<RecordContactTitlesComp>" & vbCrLf
                oRsContactTitles = grsGetDBRecordset(oClientInfo, "CT.ContactTitleName, CT.ContactTitleDesc", sContactTitles, "C.ContactID=" & oRsContactComp.Item("ContactID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
                sUserData = sUserData & gsRecord2Xml(oRsContactTitles, True)
                oRsContactTitles.Close()
                sUserData = sUserData & "</RecordContactTitlesComp>" & vbCrLf

                sUserData = sUserData & "<RecordContactPositionsComp>" & vbCrLf
                oRsContactPositions = grsGetDBRecordset(oClientInfo, "CP.ContactPositionName, CP.ContactPositionDesc", sContactPositions, "C.ContactID=" & oRsContactComp.Item("ContactID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
                sUserData = sUserData & gsRecord2Xml(oRsContactPositions, True)
                oRsContactPositions.Close()
                sUserData = sUserData & "</RecordContactPositionsComp>" & vbCrLf

                sUserData = sUserData & "<RecordContactDepartmentsComp>" & vbCrLf
                oRsContactDepartments = grsGetDBRecordset(oClientInfo, "CD.ContactDepartmentName, CD.ContactDepartmentDesc", sContactDepartments, "C.ContactID=" & oRsContactComp.Item("ContactID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
                sUserData = sUserData & gsRecord2Xml(oRsContactDepartments, True)
                oRsContactDepartments.Close()
                sUserData = sUserData & "</RecordContactDepartmentsComp>" & vbCrLf

                sUserData = sUserData & "<RecordContactProfessionsComp>" & vbCrLf
                oRsContactProfessions = grsGetDBRecordset(oClientInfo, " CP.ContactProfessionName, CP.ContactProfessionDesc", sContactProfessions, "C.ContactID=" & oRsContactComp.Item("ContactID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
                sUserData = sUserData & gsRecord2Xml(oRsContactProfessions, True)
                oRsContactProfessions.Close()
                sUserData = sUserData & "</RecordContactProfessionsComp>" & vbCrLf

                sUserData = sUserData & "</RECORD" & lContactCompID & ">" & vbCrLf
                oRsContactComp.MoveNext()
            Loop
            sUserData = sUserData & "</RecordContactsComp>" & vbCrLf

            sUserData = sUserData & "</RecordLeadCompetitorsAddress>" & vbCrLf
            ' The competitor address and its contact recordsets are closed only after the nested
            ' contact loop has finished.
            oRs.Close()
            oRsContactComp.Close()
            sUserData = sUserData & "<RecordLeadCompetitorsAddressGroup>" & vbCrLf
            oRsAddressGroup = grsGetDBRecordset(oClientInfo, "AG.AddressGroupName,AG.AddressGroupDesc", sPartnerReference, "A.AddressID=" & oRsCompetitor.Item("AddressID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
            sUserData = sUserData & gsRecord2Xml(oRsAddressGroup, True)
            oRsAddressGroup.Close()
            sUserData = sUserData & "</RecordLeadCompetitorsAddressGroup>" & vbCrLf

            sUserData = sUserData & "<RecordLeadCompetitorsMA>" & vbCrLf
            oRsSalesMarketingAttribute = grsGetDBRecordset(oClientInfo, "MA.AttributeName,MA.AttributeDesc", sQuery, "A.AddressID=" & oRsCompetitor.Item("AddressID").lValue, "", "", PublicEnums.wfEnumDataSources.wfMaindata)
            sUserData = sUserData & gsRecord2Xml(oRsSalesMarketingAttribute, True)
            oRsSalesMarketingAttribute.Close()
            sUserData = sUserData & "</RecordLeadCompetitorsMA>" & vbCrLf

            sUserData = sUserData & "</RECORD" & lCompetitorID & ">" & vbCrLf
            oRsCompetitor.MoveNext()
        Loop
        oRsCompetitor.Close()
        sUserData = sUserData & "</RecordLeadCompetitors>" & vbCrLf
        ' The closing tag matches the DlgParams element opened at the start.
        sUserData = sUserData & "</DlgParams>"
        Return sUserData
    End Function
    'Please adapt: now only one contact is handled
    ' no lead-state handling
    Private Function mlCreateProspect(ByVal oClientInfo As ClientInfo) As Int32
        ' Creates a company address, a prospect and one contact from the registration fields,
        ' using the given context for every query. Numbers come from gsFormatBaseNumberNew and IDs
        ' from glGetNextRecordID, and text fields are cut to the column lengths. Returns the new
        ' address ID, which the caller passes to lCreateLead.
        Dim lAddressID As Int32
        Dim sIns As String
        Dim sInsValue As String
        Dim lProspectID As Int32
        Dim lContactCount As Int32
        Dim lContactID As Int32
        Dim sContactAddrTitle As String
        Dim sContactTitle As String
        Dim sContactNumber As String
        Dim sDefaultProspSource As String
        Dim sDefaultProspGroup As String
        Dim sProspSource As String
        Dim sProspGroup As String
        Dim sProspCount As String
        Dim sAddr As String

        ' Daten einfuegen
        ' tdAddress,tdContacts, tdProspect

        ' Zuerst Addresse
        sAddr = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Addresses")
        lAddressID = RecordID.glGetNextRecordID(oClientInfo, "tdAddresses")

        ' Field list for the address row; the value list built next must keep the same order.
        sIns = "AddressID," & _
               "AddressNumber,Name1,Matchcode,Street,PostalCode,City,Homepage,CreationDate,CreationUser,Country,PortalID"

        ' Matchcode is company, comma and city cut to 50 characters. Example: company Acme and
        ' city Berlin give Acme, Berlin.
        sInsValue = gsCStr(lAddressID) & "," & gsStr2Sql(sAddr) & "," & gsStr2Sql(Left(msCompany, 50)) & _
                    "," & gsStr2Sql(Left(msCompany & ", " & msCity, 50)) & _
                    "," & gsStr2Sql(Left(msStreet, 50)) & _
                    "," & gsStr2Sql(Left(msPostalCode, 10)) & _
                    "," & gsStr2Sql(Left(msCity, 50)) & _
                    "," & gsStr2Sql(Left(msWebsite, 255)) & _
                    "," & gsDate2Sql(CDate(Date.Today)) & _
                    "," & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & _
                    "," & gsStr2Sql(msCountry) & _
                    "," & gsStr2Sql(msPortalID)

        ' Addresse und Contacte erzeugen  
        Dim sQuery1 As String
        sQuery1 = "INSERT INTO tdAddresses (" & sIns & ") VALUES (" & sInsValue & ")"
        glDBExecute(oClientInfo, sQuery1)

        ' get first default Value for prospect source and prospect group
        sDefaultProspGroup = gsGetDBValue(oClientInfo, "TOP 1 ProspectGroupName", "tdProspectGroups", "", "", PublicEnums.wfEnumDataSources.wfMaindata)
        ' The group is cut to 10 characters; an empty result is only logged and still inserted.
        sProspGroup = Left(gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='HostingProspectGroup'", sDefaultProspGroup, PublicEnums.wfEnumDataSources.wfSysData), 10)
        If sProspGroup = "" Then oClientInfo.LogSysEvent("There is no HostingProspectGroup-entry in tsSettings!")
        sDefaultProspSource = gsGetDBValue(oClientInfo, "TOP 1 ProspectSourceName", "tdProspectSources", "", "", PublicEnums.wfEnumDataSources.wfMaindata)
        ' Same fallback and 10-character limit for the prospect source, with the first
        ' tdProspectSources row as default.
        sProspSource = Left(gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='HostingProspectSource'", sDefaultProspSource, PublicEnums.wfEnumDataSources.wfSysData), 10)
        If sProspSource = "" Then oClientInfo.LogSysEvent("There is no HostingProspectSource-entry in tsSettings!")
        ' Prospect erzeugen
        ' Felder für den Insert 
        ' und Fertig ist der Prospect-Record
        sProspCount = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Prospects")
        ' tdProspects
        lProspectID = RecordID.glGetNextRecordID(oClientInfo, "tdProspects")

        sIns = "ProspectID,AddressID,ProspectNumber,ProspectGroup,ProspectSource,MatchcodeAdd,CreationDate,CreationUser"
        ' The prospect row points to the address just created and reuses its company and city
        ' matchcode.
        sInsValue = gsCStr(lProspectID) & "," & gsCStr(lAddressID) & "," & gsStr2Sql(sProspCount) & "," & gsStr2Sql(sProspGroup) & "," & gsStr2Sql(sProspSource) & _
                     "," & gsStr2Sql(Left(msCompany & ", " & msCity, 50)) & _
                    "," & gsDate2Sql(CDate(Date.Today)) & _
                    "," & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)

        sQuery1 = "INSERT INTO tdProspects (" & sIns & ") VALUES (" & sInsValue & ")"
        glDBExecute(oClientInfo, sQuery1)

        ' tdContacts
        lContactCount = glGetDBCount(oClientInfo, "tdContacts", "AddressID=" & gsCStr(lAddressID), "*", PublicEnums.wfEnumDataSources.wfMaindata)

        ' The count is taken for the brand-new address, so it is normally 0 and the contact number
        ' becomes the address number followed by .1.
        sContactNumber = sAddr & "." & (lContactCount + 1)
        ' The comparison is lower-cased, so Herr, HERR and herr all select the male salutation;
        ' anything else, including Herr/Frau, gets the generic plural salutation and an empty
        ' contact name.
        Select Case msUserTitle.ToLower()
            Case "herr"
                sContactAddrTitle = Left(gsTranslate(oClientInfo, "Sehr geehrter Herr") & " " & msLastName, 50)
                sContactTitle = Left(gsTranslate(oClientInfo, "Herrn") & " " & msFirstName & " " & msLastName, 50)
            Case "frau"
                sContactAddrTitle = Left(gsTranslate(oClientInfo, "Sehr geehrte Frau") & " " & msLastName, 50)
                sContactTitle = Left(gsTranslate(oClientInfo, "Frau") & " " & msFirstName & " " & msLastName, 50)
            Case Else
                sContactAddrTitle = Left(gsTranslate(oClientInfo, "Sehr geehrte Damen und Herren"), 50)
                sContactTitle = ""
        End Select
        lContactID = RecordID.glGetNextRecordID(oClientInfo, "tdContacts")

        sIns = "ContactID,AddressID,ContactNumber,Matchcode," & _
               "FirstName,LastName,PhoneNr,EMail,Homepage," & _
               "Street,PostalCode,City," & _
               "AddrTitle,FormOfAddress,ContactName,CreationDate,CreationUser"

        ' Each text field is cut to its column size, for example phone to 30 and e-mail to 80
        ' characters; AddrTitle gets the raw title.
        sInsValue = gsCStr(lContactID) & "," & gsCStr(lAddressID) & "," & gsStr2Sql(sContactNumber) & "," & gsStr2Sql(Left(msLastName & ", " & msFirstName, 50)) & _
                   "," & gsStr2Sql(Left(msFirstName, 50)) & _
                   "," & gsStr2Sql(Left(msLastName, 50)) & _
                   "," & gsStr2Sql(Left(msUserPhone, 30)) & _
                   "," & gsStr2Sql(Left(msEmail, 80)) & _
                   "," & gsStr2Sql(Left(msWebsite, 50)) & _
                   "," & gsStr2Sql(Left(msStreet, 50)) & _
                   "," & gsStr2Sql(Left(msPostalCode, 10)) & _
                   "," & gsStr2Sql(Left(msCity, 50)) & _
                   "," & gsStr2Sql(msUserTitle) & _
                   "," & gsStr2Sql(sContactAddrTitle) & _
                   "," & gsStr2Sql(sContactTitle) & _
                   "," & gsDate2Sql(CDate(Date.Today)) & _
                   "," & gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)

        sQuery1 = "INSERT INTO tdContacts (" & sIns & ") VALUES (" & sInsValue & ")"
        glDBExecute(oClientInfo, sQuery1)

        ' Returns the address ID, not the prospect or contact ID.
        Return lAddressID

    End Function

    ''' <summary>
    ''' Inserts one lead for an address, taking state, source, result and division from settings and
    ''' client properties, and returns the new lead ID. Returns 0 without inserting when the state,
    ''' source or partner setting is missing, each case logged.
    ''' </summary>
    Public Shared Function lCreateLead(ByVal oClientInfo As ClientInfo, ByVal lAddressID As Int32) As Int32
        ' createLead -without-Detail-Records)
        Dim lStateID As Int32
        Dim lLeadSource As Int32
        Dim lResult As Int32
        Dim lLeadID As Int32
        Dim lPartnerID As Int32
        Dim sLeadNumber As String
        Dim sDesc As String
        Dim sQuery As String
        Dim lDivisionNr As Int32

        lStateID = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" & gsStr2Sql("SaaSLeadTransferStateID"), 0, PublicEnums.wfEnumDataSources.wfSysData)
        If lStateID = 0 Then
            oClientInfo.LogSysEvent("Entry 'SaaSLeadTransferStateID' in tsSettings does not exists!")
            Return 0
        End If
        lLeadSource = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" & gsStr2Sql("SaaSDemoUserLeadSourceID"), 0, PublicEnums.wfEnumDataSources.wfSysData)
        If lLeadSource = 0 Then
            oClientInfo.LogSysEvent("Entry 'SaaSDemoUserLeadSourceID' in tsSettings does not exists!")
            Return 0
        End If
        ' A missing result setting is not an error; the fallback 0 is inserted as the lead result.
        lResult = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" & gsStr2Sql("SaaSDemoUserLeadResultID"), 0, PublicEnums.wfEnumDataSources.wfSysData)

        ' The partner ID is only required to exist here; it is not written to the lead.
        lPartnerID = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" & gsStr2Sql("SaaSPartnerID"), 0, PublicEnums.wfEnumDataSources.wfSysData)
        If lPartnerID = 0 Then
            oClientInfo.LogSysEvent("Entry 'SaaSPartnerID' in tsSettings does not exists!")
            Return 0
        End If

        lLeadID = RecordID.glGetNextRecordID(oClientInfo, "tdLeads")
        sLeadNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Leads")
        sDesc = gsTranslate(oClientInfo, "Neuer Demo-User")
        lDivisionNr = oClientInfo.oClientProperties.lDivisionNr
        ' First and last contact dates are today, while the creation stamp uses the current date
        ' and time.
        sQuery = "INSERT INTO tdLeads(LeadID,LeadNumber,LeadDesc,LeadSource,LeadState,AddressID,FirstContactDate,LastContactDate,Result,CreationDate,CreationUser, DivisionNr) VALUES ( " & _
                     lLeadID & "," & _
                     gsStr2Sql(sLeadNumber) & "," & _
                     gsStr2Sql(sDesc) & "," & _
                     lLeadSource & "," & _
                     lStateID & "," & _
                     lAddressID & "," & _
                     gsDate2Sql(CDate(Date.Today)) & "," & _
                     gsDate2Sql(CDate(Date.Today)) & "," & _
                     lResult & "," & _
                     gsDate2Sql(CDate(Date.Now)) & "," & _
                     gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," & _
                     lDivisionNr & ")"

        glDBExecute(oClientInfo, sQuery)
        Return lLeadID
    End Function
    ''' <summary>
    ''' Hands a lead to the partner configured in SaaSPartnerID. The first time, it records a
    ''' transfer row, stamps the lead, and links the partner's address to the lead's address as a
    ''' delivery address. It then ensures a business-link row and sends the address XML through the
    ''' TransferLeads and TransferProspects partner methods. Returns False only when a required
    ''' setting is missing; otherwise True, with the outcome written to the log.
    ''' </summary>
    Public Shared Function bTransferLead(ByVal oClientInfo As ClientInfo, ByVal lLeadID As Int32) As Boolean
        Dim sQuery As String
        Dim dTransfer As Date
        Dim lNextTransferID As Int32
        Dim sLinkType As String
        Dim sUpdate As String
        Dim lSenderAddressID As Int32
        Dim lCount As Int32
        Dim lReceiverPartnerID As Int32
        Dim lBLTransfer As Int32
        Dim lEditProspectDetails As Int32 = -1
        Dim lParentPartnerID As Int32 = 0
        Dim xmlAddress As String
        Dim lTo As Int32
        Dim sError As String = ""
        Dim sResult As String

        ' if child partner -> convert to local add or contact ID

        sLinkType = gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" & gsStr2Sql("SaaSAddressLinkTypes"), "", PublicEnums.wfEnumDataSources.wfSysData)
        If sLinkType = "" Then
            oClientInfo.LogSysEvent("Entry 'SaaSAddressLinkTypes' in tsSettings does not exists!")
            Return False
        End If
        ' Any non-zero value is enough here, while gsAddNewDemoUser only calls this when the
        ' setting is -1.
        lBLTransfer = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" & gsStr2Sql("SaaSDemoUserTransferBusinessLink"), 0, PublicEnums.wfEnumDataSources.wfSysData)
        If lBLTransfer = 0 Then
            oClientInfo.LogSysEvent("Entry 'SaaSDemoUserTransferBusinessLink' in tsSettings does not allow sending business link!")
            Return False
        End If

        lReceiverPartnerID = glGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting=" & gsStr2Sql("SaaSPartnerID"), 0, PublicEnums.wfEnumDataSources.wfSysData)
        If lReceiverPartnerID = 0 Then
            oClientInfo.LogSysEvent("Entry 'SaaSPartnerID' in tsSettings does not exists!")
            Return False
        End If

        ' Hosting sendet das Lead

        lSenderAddressID = glGetDBValue(oClientInfo, "AddressID", "tdLeads", "LeadID=" & lLeadID, 0, PublicEnums.wfEnumDataSources.wfMaindata)
        If lReceiverPartnerID <> 0 Then
            ' Transfer, lead stamp and delivery-address rows are written only when no transfer of
            ' this lead to this partner exists yet.
            lCount = glGetDBCount(oClientInfo, "tdLeadTransfers", "LeadID=" & lLeadID & "AND PartnerID=" & lReceiverPartnerID, "*", PublicEnums.wfEnumDataSources.wfMaindata)
            If lCount = 0 Then
                lNextTransferID = RecordID.glGetNextRecordID(oClientInfo, "tdLeadTransfers")
                dTransfer = Date.Now
                ' The transfer row starts with Result 0.
                lTo = 0
                sQuery = "INSERT INTO tdLeadTransfers(TransferID, LeadID, PartnerID,TransferDate,TransferUser, Result) VALUES (" & _
                          lNextTransferID & "," & _
                          lLeadID & "," & _
                          lReceiverPartnerID & "," & _
                          gsDateTime2Sql(dTransfer) & "," & _
                          gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) & "," & _
                          lTo & ")"
                glDBExecute(oClientInfo, sQuery)

                sUpdate = "TransferDate=" & gsDateTime2Sql(dTransfer)
                ' The lead gets the same timestamp as the transfer row.
                glDBUpdate(oClientInfo, "tdLeads", sUpdate, "LeadID=" & lLeadID)

                'go through the addresses and create a local delivery Address
                If sLinkType <> "" Then
                    Dim lLocalPartnerAddrID As Int32
                    ' get of the local addressID for the partner receiver
                    lLocalPartnerAddrID = glGetDBValue(oClientInfo, "AddressID", "tdPartners", "PartnerID=" & lReceiverPartnerID, 0, PublicEnums.wfEnumDataSources.wfMaindata)
                    ' The setting text is placed inside Convert(int, ...), so it has to hold a
                    ' number; example: 3 becomes Convert(int,3).
                    sQuery = "INSERT INTO tdDeliveryAddresses(AddressID,DeliveryAddressID, LinkType) VALUES(" & lLocalPartnerAddrID & "," & lSenderAddressID & ", Convert(int," & sLinkType & "))"
                    glDBExecute(oClientInfo, sQuery)
                End If
            End If
        End If

        If (lBLTransfer <> 0) And
           (lEditProspectDetails <> 0) And
           (lReceiverPartnerID <> 0) Then
            ' The business-link row is inserted only once per address, lead and partner; its
            ' opportunity column receives lParentPartnerID, which is 0 here.
            lCount = glGetDBCount(oClientInfo, "tdLeadBusinessLinks", "InternalAddressID=" & lSenderAddressID & " AND InternalLeadID=" & lLeadID & " AND InternalPartnerID=" & lReceiverPartnerID, "*", PublicEnums.wfEnumDataSources.wfMaindata)
            If lCount = 0 Then
                sQuery = ""
                sQuery = "INSERT INTO tdLeadBusinessLinks(InternalAddressID,InternalLeadID, " & _
                                                   "InternalOpportunityID, InternalPartnerID) Values(" & _
                                   lSenderAddressID & "," & _
                                   lLeadID & "," & _
                                   lParentPartnerID & "," & _
                                   lReceiverPartnerID & ")"

                glDBExecute(oClientInfo, sQuery)
            End If
            ' The payload is built after the business-link insert, so the new row appears in its
            ' business-link section.
            xmlAddress = msGetAddressXML(oClientInfo, lSenderAddressID)

            ' Only a successful lead transfer stores ReceiverPartnerID on the lead.
            If gbSendPartnerMethod(oClientInfo, lReceiverPartnerID, "TransferLeads", xmlAddress, 0, 0, sError) Then
                'ok
                sResult = sError
                sQuery = "ReceiverPartnerID=" & lReceiverPartnerID
                glDBUpdate(oClientInfo, "tdLeads", sQuery, "LeadID=" & lLeadID)

            Else
                sResult = "ERROR:" & sError
            End If

            ' The second call overwrites sResult, so the logged line reports the prospect transfer
            ' outcome.
            If gbSendPartnerMethod(oClientInfo, lReceiverPartnerID, "TransferProspects", xmlAddress, 0, 0, sError) Then
                'ok
                sResult = sError
            Else
                sResult = "ERROR:" & sError
            End If
        Else
            sResult = "Lead-Verteilung hat nicht funktioniert, da entweder die Funktionalität in den Grundlagen des Lead-Managers nicht aktiviert, oder an keinen Partner weitergeleitet wurde!"
        End If
        ' The result is only logged; callers learn nothing about a failed partner call from the
        ' return value.
        oClientInfo.LogSysEvent("Lead-Transfer-Result:" & sResult)
        Return True

    End Function

    ''' <summary>
    ''' True when no tsUsers row has this user name, meaning the name is still free.
    ''' </summary>
    Public Shared Function bCheckLogin(ByVal oClientInfo As ClientInfo, ByVal sUserName As String) As Boolean
        Return Not (gbDBExists(oClientInfo, "UserName", "tsUsers", "UserName=" & gsStr2Sql(sUserName), PublicEnums.wfEnumDataSources.wfSysData))
    End Function
    ''' <summary>
    ''' Checks the current sUserID through the shared overload.
    ''' </summary>
    Public Function bCheckLogin(ByVal oClientInfo As ClientInfo) As Boolean
        Return Me.bCheckLogin(oClientInfo, Me.sUserID)
    End Function
End Class
