' Holds the per-request state of a CMS page render: the HTTP objects, the client info, the current
' site, group, layout and format IDs, and flags that shape output. Helper objects for design,
' site, content, menu, format and data view are created lazily, one per instance, on first access.
' Fixed marker strings in "$Name$" form or pseudo-URL form, plus HTML-comment markers around
' permission-controlled regions, are supplied for generated markup. Several read-only properties
' memoize database lookups in private collections keyed by their arguments: a failing Item lookup
' jumps to an error handler, which queries the database and stores the result. Add-in objects are
' created by name with errors suppressed, so a failed creation yields Nothing.
Option Strict Off
Option Explicit On

Imports System.Web
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSInfo
Imports dorrador.Sys.SysOptions
Imports wfc = dorrador.Sys.Data.SysConstants.wfConstants
Imports dorrador.Sys.Tools
Imports dorrador.Sys.SystemInfo
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.BusinessTasks.CMS.ASPCMS.ASPCMSDataView
Imports dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin
Imports dorrador.Sys.DataViews


Public Class ASPCMSInfo

    Public oClientInfo As dorrador.Sys.Data.ClientInfo
    Public oRequest As System.Web.HttpRequest
    Public oServer As System.Web.HttpServerUtility
    Public oResponse As System.Web.HttpResponse

    Public bSSL As Boolean
    Public colFormParameter As dorrador.Sys.Tools.Collection
    Public sLanguage As String

    Public lSiteID As Integer
    Public sGroupTreeOrig As String
    Public sMode As String = String.Empty
    ''' <summary>
    ''' The value is stored only as the string sMode. The getter converts it with glCInt and the
    ''' setter with gsCStr, so both names always read the same value; for example, setting lMode = 3
    ''' leaves sMode = "3".
    ''' </summary>
    Public Property lMode() As Integer
        Get
            Return glCInt(sMode)
        End Get
        Set(ByVal Value As Integer)
            sMode = gsCStr(Value)
        End Set
    End Property

    Public lMarketingKeyID As Integer
    Public sMarketingAddressInfo As String

    Public bLogging As Boolean
    Public bInternalLogging As Boolean
    Public sBodyTag As String
    Public sHeaderTag As String
    Public bUseScript As Boolean
    Public bEnableXMLView As Boolean
    Public bUseSearchEngine As Boolean
    Public sPrefixSearchEngine As String
    Public sAddCSSLink As String
    Public bUseContextTranslation As Boolean
    Public bHostLogging As Boolean = False
    
    
    Public Enum wfEnumSiteTypeClasses
        wfSiteTypeClassesDesign = 1
        wfSiteTypeClassesList = 5
        wfSiteTypeClassesEntity = 6
        wfSiteTypeClassesInfoView = 14
        wfSiteTypeClassesDynForm = 19
    End Enum

    Public Enum wfEnumTranslationCategory
        wfTranslation = 0
        wfTranslationContent = 1
        wfTranslationSiteGroup = 2
        wfTranslationSite = 3
        wfTranslationSiteType = 4
        wfTranslationItem = 5
        wfTranslationFieldCaption = 6
    End Enum

    Friend Const wfKeyPassword As String = "Kennwortverschluesselung"
    Friend Const wfKeyStatus As String = "Statuskodierung"

    Public ReadOnly Property sWebPageRoot() As String
            Get
                Return "$WebPageRoot$"

            End Get
    End Property

    Public ReadOnly Property sWebPageRootSSL() As String
            Get
                Return "$WebPageRootSSL$"

            End Get
    End Property
    ''' <summary>
    ''' Reads "Login_UserName" from the oCMSInfos property bag, so the result is whatever was stored
    ''' under that key. The bag is created on demand, so this never reads from a Nothing bag.
    ''' </summary>
    Public ReadOnly Property sUserInitals() As String
            Get
            Return oCMSInfos.sProp("Login_UserName")

            End Get
    End Property
    Public ReadOnly Property sUserClientID() As String
            Get
            Return oCMSInfos.sProp("Login_ClientID")

            End Get
    End Property
    ''' <summary>
    ''' Only a browser platform of exactly "WinCE" counts as mobile. Any error while reading
    ''' oRequest.Browser, such as oRequest being Nothing, goes to the handler and returns False
    ''' instead of raising.
    ''' </summary>
    Public ReadOnly Property bMobile() As Boolean
            Get
            On Error GoTo NoMobile
            
            If oRequest.Browser.Platform = "WinCE" Then
                bMobile = True
            Else
                bMobile = False
            End If
            Exit Property
            
        NoMobile:
            bMobile = False
            
            End Get
    End Property
    ''' <summary>
    ''' The complete form prefixes the "$WebPageRoot$" marker, not a resolved root, giving
    ''' "$WebPageRoot$/Shop/Shop.aspx". With bComplete False, only the relative "/Shop/Shop.aspx" is
    ''' returned.
    ''' </summary>
    Public ReadOnly Property wfShopFile(Optional ByVal bComplete As Boolean = True) As String
            Get
            If bComplete Then
                wfShopFile = sWebPageRoot & "/Shop/Shop.aspx"
            Else
                wfShopFile = "/Shop/Shop.aspx"
            End If

            End Get
    End Property
    ''' <summary>
    ''' Same pattern as wfShopFile. True gives "$WebPageRoot$/CMS/CMS.aspx"; False gives
    ''' "/CMS/CMS.aspx".
    ''' </summary>
    Public ReadOnly Property wfPortalFile(Optional ByVal bComplete As Boolean = True) As String
            Get
            If bComplete Then
                wfPortalFile = sWebPageRoot & "/CMS/CMS.aspx"
            Else
                wfPortalFile = "/CMS/CMS.aspx"
            End If

            End Get
    End Property

    ''' <summary>
    ''' Replace swaps the first "$1$" for the field name. For "Price", the "$$1$$" tail becomes
    ''' "$Price$", so the result is "&lt;!-- $PermissionNew:$Price$". The matching End marker is "
    ''' $PermissionNew:$Price$ --&gt;", so markup emitted between the two sits inside an HTML
    ''' comment.
    ''' </summary>
    Public ReadOnly Property wfCommentPermissionNewStart(ByVal sFieldName As String) As String
            Get
            wfCommentPermissionNewStart = Replace("<!-- $PermissionNew:$$1$$", "$1$", sFieldName)
            End Get
    End Property

    Public ReadOnly Property wfCommentPermissionNewEnd(ByVal sFieldName As String) As String
            Get
            wfCommentPermissionNewEnd = Replace(" $PermissionNew:$$1$$ -->", "$1$", sFieldName)
            End Get
    End Property

    ''' <summary>
    ''' Works the same as the PermissionNew pair. Start opens an HTML comment and the matching End
    ''' closes it, with the field name placed between dollar signs.
    ''' </summary>
    Public ReadOnly Property wfCommentPermissionChangeStart(ByVal sFieldName As String) As String
            Get
            wfCommentPermissionChangeStart = Replace("<!-- $PermissionChange:$$1$$", "$1$", sFieldName)
        End Get
    End Property

    Public ReadOnly Property wfCommentPermissionChangeEnd(ByVal sFieldName As String) As String
            Get
            wfCommentPermissionChangeEnd = Replace(" $PermissionChange:$$1$$ -->", "$1$", sFieldName)
        End Get
    End Property
    ''' <summary>
    ''' Unlike the New and Change pairs, the ReadOnly markers carry no "&lt;!--" or "--&gt;", so
    ''' text between them is not hidden as an HTML comment. For "Price", the result is
    ''' "$PermissionReadOnlyStart:$Price$".
    ''' </summary>
    Public ReadOnly Property wfCommentPermissionReadOnlyStart(ByVal sFieldName As String) As String
            Get
            wfCommentPermissionReadOnlyStart = Replace("$PermissionReadOnlyStart:$$1$$", "$1$", sFieldName)
            End Get
    End Property

    Public ReadOnly Property wfCommentPermissionReadOnlyEnd(ByVal sFieldName As String) As String
            Get
            wfCommentPermissionReadOnlyEnd = Replace(" $PermissionReadOnlyEnd:$$1$$", "$1$", sFieldName)
            End Get
    End Property


    ''' <summary>
    ''' Cache marker strings are fixed literals. Any code matching them must use the exact text,
    ''' including the dollar signs.
    ''' </summary>
    Public ReadOnly Property wfCacheLanguage() As String
            Get
                Return "$CacheLanguage$"

            End Get
    End Property
    Public ReadOnly Property wfCacheParameter() As String
            Get
                Return "$CacheParameter$"

            End Get
    End Property
    Public ReadOnly Property wfCacheCMSTitle() As String
            Get
                Return "$CacheTitle$"

            End Get
    End Property
    Public ReadOnly Property wfCacheCurrentSiteID() As String
            Get
                Return "$CacheCurrentSiteID$"

            End Get
    End Property
    Public ReadOnly Property wfCacheCurrentSiteGroupID() As String
            Get
                Return "$CacheCurrentSiteGroupID$"

            End Get
    End Property
    
    ''' <summary>
    ''' Unlike the neighbouring markers, this one is a pseudo-URL rather than a "$...$" token.
    ''' </summary>
    Public ReadOnly Property wfCacheRoot() As String
            Get
                Return "http://cachewebpageroot"

            End Get
    End Property
    Public ReadOnly Property wfCacheClientID() As String
            Get
                Return "$CacheClientID$"

            End Get
    End Property
    Public ReadOnly Property wfCachePageCallID() As String
            Get
                Return "$CachePageCallID$"

            End Get
    End Property
    Public ReadOnly Property wfCacheOnLoadScript() As String
            Get
                Return "$CacheOnLoadScript$"

            End Get
    End Property
    Public ReadOnly Property wfCacheDesignFormat() As String
            Get
                Return "$CacheDesignFormat$"

            End Get
    End Property
    Public ReadOnly Property wfCacheDesignAction() As String
            Get
                Return "$CacheDesignAction$"

            End Get
    End Property
    ''' <summary>
    ''' Returns the same literal as sWebPageRoot, so both produce an identical marker in output.
    ''' </summary>
    Public ReadOnly Property wfCacheWebPageRoot() As String
            Get
                Return "$WebPageRoot$"

            End Get
    End Property
    ''' <summary>
    ''' The "Real" markers are plain tokens for a line break, a semicolon and a quote character.
    ''' Each is returned as a fixed string.
    ''' </summary>
    Public ReadOnly Property wfRealCrLf() As String
            Get
                Return "$RealCrLf$"

            End Get
    End Property
    Public ReadOnly Property wfRealSemicolon() As String
            Get
                Return "$RealSemicolon$"

            End Get
    End Property
    Public ReadOnly Property wfRealQuot() As String
            Get
                Return "$RealQuot$"

            End Get
    End Property
    Public ReadOnly Property wfRefreshKey() As String
            Get
                Return "$RefreshKey$"

            End Get
    End Property
    ''' <summary>
    ''' These pseudo-URLs differ in their trailing slashes. sPageShop, sReplacePathApp,
    ''' sReplacePathDoc, sReplaceCurrent and sReplaceEmpty2 end with "/", while sPagePortal and
    ''' sReplaceEmpty do not, so text matching must use the exact form.
    ''' </summary>
    Public ReadOnly Property sPageShop() As String
            Get
                Return "http://shop.aspx/"

            End Get
    End Property
    Public ReadOnly Property sPagePortal() As String
            Get
        Return "http://cms.aspx"

            End Get
    End Property
    Public ReadOnly Property sReplacePathApp() As String
            Get
                Return "http://replaceapp/"

            End Get
    End Property
    Public ReadOnly Property sReplacePathDoc() As String
            Get
                Return "http://replacedoc/"

            End Get
    End Property
    Public ReadOnly Property sReplaceEmpty() As String
            Get
                Return "http://replaceempty"

            End Get
    End Property
    Public ReadOnly Property sReplaceCurrent() As String
            Get
                Return "http://replacecurrent/"

            End Get
    End Property
    Public ReadOnly Property sReplaceEmpty2() As String
            Get
                Return "http://replaceempty2/"

            End Get
    End Property


    Public sErrMessage As String

    Private moCMSInfosInt As dorrador.Sys.Tools.DynamicObject

    ''' <summary>
    ''' The getter creates an empty DynamicObject on first use. Assigning Nothing through the setter
    ''' simply makes the next read start a fresh empty bag.
    ''' </summary>
    Public Property oCMSInfos() As dorrador.Sys.Tools.DynamicObject
            Get
            If moCMSInfosInt Is Nothing Then
                moCMSInfosInt = New dorrador.Sys.Tools.DynamicObject
            End If
            oCMSInfos = moCMSInfosInt
            End Get
            Set(ByVal Value As dorrador.Sys.Tools.DynamicObject)
            moCMSInfosInt = Value
            End Set
        End Property

    '************************************************
    '* Property:       oDesign
    '***********************************************
    Private moDesignInt As ASPCMSDesign
        ''' <summary>
        ''' The design helper is created on first read and then reused for the life of this
        ''' instance. There is no setter, so it cannot be replaced from outside.
        ''' </summary>
        Public ReadOnly Property oDesign() As ASPCMSDesign
            Get
            If moDesignInt Is Nothing Then
                moDesignInt = New ASPCMSDesign
            End If
            oDesign = moDesignInt
            End Get
        End Property

    '************************************************
    '* Property:       oSite
    '***********************************************
    Private moSiteInt As ASPCMSSite
        Public ReadOnly Property oSite() As ASPCMSSite
            Get
            If moSiteInt Is Nothing Then
                moSiteInt = New ASPCMSSite
            End If
            oSite = moSiteInt
            End Get
        End Property

    '************************************************
    '* Property:       oContent
    '***********************************************
    Private moContentInt As ASPCMSContent
        Public ReadOnly Property oContent() As ASPCMSContent
            Get
            If moContentInt Is Nothing Then
                moContentInt = New ASPCMSContent
            End If
            oContent = moContentInt
            End Get
        End Property

    '************************************************
    '* Property:       oMenu
    '***********************************************
    Private moMenuInt As ASPCMSMenu
        Public ReadOnly Property oMenu() As ASPCMSMenu
            Get
            If moMenuInt Is Nothing Then
                moMenuInt = New ASPCMSMenu
            End If
            oMenu = moMenuInt
            End Get
        End Property

    '************************************************
    '* Property:       oFormat
    '***********************************************
    Private moFormatInt As ASPCMSFormat
        Public ReadOnly Property oFormat() As ASPCMSFormat
            Get
            If moFormatInt Is Nothing Then
                moFormatInt = New ASPCMSFormat
            End If
            oFormat = moFormatInt
            End Get
        End Property

    '************************************************
    '* Property:       oDataView
    '***********************************************
    Private moDataViewInt As ASPCMSDataView
        Public ReadOnly Property oDataView() As ASPCMSDataView
            Get
            If moDataViewInt Is Nothing Then
                moDataViewInt = New ASPCMSDataView
            End If
            oDataView = moDataViewInt
            End Get
        End Property

    ''' <summary>
    ''' The key combines the content ID, the format ID and the current sLanguage. For example,
    ''' content 12, format 3 and language "D" give "ContentCache_12_3_D", so each language keeps its
    ''' own entry. sLanguage must be set before storing or reading.
    ''' </summary>
    Public Sub gContentCache(ByVal lContentID As Integer, ByVal lFormatID As Integer, ByVal sContent As String)

            oCMSInfos.Prop("ContentCache_" & lContentID & "_" & lFormatID & "_" & sLanguage) = sContent

        End Sub
    ''' <summary>
    ''' Reads the same key that gContentCache writes and passes sDefault to sProp as the fallback
    ''' value.
    ''' </summary>
    Public Function gsContentCache(ByVal lContentID As Integer, ByVal lFormatID As Integer, ByVal sDefault As String) As String

            gsContentCache = oCMSInfos.sProp("ContentCache_" & lContentID & "_" & lFormatID & "_" & sLanguage, sDefault)

        End Function

    Public Function oAddinClass(ByVal sClassName As String) As dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin.ICMSAddin
        Return oAddinClass(sClassName, "")
    End Function
    ''' <summary>
    ''' The text before the first dot is passed as the first argument to CreateObject. Without a
    ''' full name, the type name is the add-in namespace plus Mid(sClassName, 3), which drops the
    ''' first two characters; for example, "A.ShopList" gives "A" and
    ''' "dorrador.BusinessTasks.CMS.CMSAddIn.ShopList".
    ''' </summary>
    Public Function oAddinClass(ByVal sClassName As String, ByVal sBusinessTaskFullName As String) As dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin.ICMSAddin
            Dim asSplit() As String


            asSplit = Split(sClassName, ".")
            ' Errors are suppressed from here, so a failed creation leaves the function result as
            ' Nothing. Callers must test for Nothing before using the add-in.
            On Error Resume Next

            If sBusinessTaskFullName = "" Then
                oAddinClass = CreateObject(asSplit(0), "dorrador.BusinessTasks.CMS.CMSAddIn." & Mid(sClassName, 3))
            Else
                oAddinClass = CreateObject(asSplit(0), sBusinessTaskFullName)
            End If

            On Error GoTo 0

        End Function


    Public Function oAddinInitClass(ByVal sClassName As String) As dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin.ICMSAddinInit
        Return oAddinInitClass(sClassName, "")
    End Function
    ''' <summary>
    ''' Same name handling and error suppression as oAddinClass, but the result is typed as
    ''' ICMSAddinInit.
    ''' </summary>
    Public Function oAddinInitClass(ByVal sClassName As String, ByVal sBusinessTaskFullName As String) As dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin.ICMSAddinInit
        Dim asSplit() As String


        asSplit = Split(sClassName, ".")
        On Error Resume Next

        If sBusinessTaskFullName = "" Then
            oAddinInitClass = CreateObject(asSplit(0), "dorrador.BusinessTasks.CMS.CMSAddIn." & Mid(sClassName, 3))
        Else
            oAddinInitClass = CreateObject(asSplit(0), sBusinessTaskFullName)
        End If

        On Error GoTo 0

    End Function

    Public Function oAddinPermissionClass(ByVal sClassName As String) As dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin.ICMSAddinPermission
        Return oAddinPermissionClass(sClassName, "")
    End Function
    ''' <summary>
    ''' Same name handling and error suppression as oAddinClass, but the result is typed as
    ''' ICMSAddinPermission.
    ''' </summary>
    Public Function oAddinPermissionClass(ByVal sClassName As String, ByVal sBusinessTaskFullName As String) As dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin.ICMSAddinPermission
        Dim asSplit() As String


        asSplit = Split(sClassName, ".")
        On Error Resume Next

        If sBusinessTaskFullName = "" Then
            oAddinPermissionClass = CreateObject(asSplit(0), "dorrador.BusinessTasks.CMS.CMSAddIn." & Mid(sClassName, 3))
        Else
            oAddinPermissionClass = CreateObject(asSplit(0), sBusinessTaskFullName)
        End If

        On Error GoTo 0

    End Function


    ''' <summary>
    ''' Cache of InternalName recordsets per site type class, keyed as "ID" plus the class ID, for
    ''' example "ID5". It lives as long as this instance.
    ''' </summary>
    Private mcolCacheInternalName As New dorrador.Sys.Tools.Collection
    '************************************************
    '* Property:       rsCacheInternalName
    '***********************************************
    Public ReadOnly Property rsCacheInternalName(ByVal lSiteTypeClassID As Integer) As dorrador.Sys.Data.Recordset
            Get
            Dim rs As dorrador.Sys.Data.Recordset

            ' An error from Item on an absent key sends control to the handler, which loads and
            ' stores the entry. Later calls with the same ID return the stored entry without a
            ' query. An error raised inside the handler itself is not caught here and reaches the
            ' caller.
            On Error GoTo NoCacheInternalName

            rsCacheInternalName = mcolCacheInternalName.Item("ID" & lSiteTypeClassID)

            Exit Property

        NoCacheInternalName:

            ' Loads the InternalName of every site type field of the class, using the
            ' company-sharing data source option.
            rs = grsGetDBRecordset(oClientInfo, "InternalName", "tdCMSSiteTypeFields", " SiteTypeClassID=" & lSiteTypeClassID, , , wfcDSCompanySharingFix)

            mcolCacheInternalName.Add(rs, "ID" & lSiteTypeClassID)
            rsCacheInternalName = rs

        End Get
    End Property

    ''' <summary>
    ''' Cache of entity names per record type, keyed as "ID" plus the record type.
    ''' </summary>
    Private mcolCacheEntityName As New dorrador.Sys.Tools.Collection
    ' Liefert den EntityName nach EntityID
    '************************************************
    '* Property:       sCacheEntity
    '***********************************************
    Public ReadOnly Property sCacheEntity(ByVal lRecordType As Integer) As String
            Get

            On Error GoTo NoCacheEntity

            sCacheEntity = mcolCacheEntityName.Item("ID" & lRecordType)

            Exit Property

        NoCacheEntity:

            ' Looks up the entity name for the record type in tsEntities and caches the value.
            ' Later reads for the same record type skip the database.
            sCacheEntity = gsGetDBValue(oClientInfo, "EntityName", "tsEntities", "EntityID=" & lRecordType)

            mcolCacheEntityName.Add(sCacheEntity, "ID" & lRecordType)

            End Get
    End Property


    ''' <summary>
    ''' Cache of action text per layout, keyed by all three arguments joined with underscores.
    ''' </summary>
    Private mcolCacheActionTextUseSiteType As New dorrador.Sys.Tools.Collection

    '************************************************
    '* Property:       rsCacheActionTextUseSiteType
    '* Kommentar: 16.3.06 - Cache Date für alle Links über alle Sitetypen beschleunigen
    '***********************************************
    Public ReadOnly Property rsCacheActionTextUseSiteType(ByVal lDesignID As Integer, ByVal lReplaceFromInfo As Integer, ByVal lUseSiteType As Integer) As dorrador.Sys.Data.FastRecordset
            Get
            Dim rs As dorrador.Sys.Data.FastRecordset

            On Error GoTo NoGetCMSActionsTextOfDesign
            ' The key joins all three arguments, so layout 7 with ReplaceFromInfo 1 and
            ' UseSiteType 0 uses "ID7_1_0". Each distinct combination is queried once.
            rsCacheActionTextUseSiteType = mcolCacheActionTextUseSiteType.Item("ID" & lDesignID & "_" & lReplaceFromInfo & "_" & lUseSiteType)
            Exit Property

        NoGetCMSActionsTextOfDesign:
            ' The joins resolve a layout to its site type and then to that type's class actions.
            ' The result holds ActionText and UseSiteType for the given ReplaceFromInfo and
            ' UseSiteType values.
            rs = gfrsGetFastRecordset(oClientInfo, _
                                  "ActionText,UseSiteType", _
                                  "tdCMSSiteTypeClassActions inner join tdCMSSiteTypes on  tdCMSSiteTypeClassActions.SiteTYpeClassID = tdCMSSiteTypes.SiteTYpeClassID inner join tdCMSLayouts on tdCMSLayouts.SiteTypeID = tdCMSSiteTypes.SiteTypeID", _
                                  "LayoutID=" & lDesignID & " AND ReplaceFromInfo = " & lReplaceFromInfo & " AND UseSiteType= " & lUseSiteType, , , wfcDSCMSSites)
            mcolCacheActionTextUseSiteType.Add(rs, "ID" & lDesignID & "_" & lReplaceFromInfo & "_" & lUseSiteType)
            rsCacheActionTextUseSiteType = rs

        End Get
    End Property

    Friend lStartSite As Integer
    Friend lStartSiteGroup As Integer
    Friend lLastPageCallID As Integer
    Friend lCurrentPageCallID As Integer


    Private mlGroupID As Integer

    Friend mcolScriptInclude As New dorrador.Sys.Tools.Collection
    Friend mcolCSSLinkInclude As New dorrador.Sys.Tools.Collection

    Private msWebPageRootFinal As String
        Private msWebPageRootFinalComplete As String
    Private msWebPageRootSSLFinal As String

    ''' <summary>
    ''' Memoized from oClientInfo.sWebPageRoot. An empty string counts as not loaded, so if the
    ''' client info returns "", it is read again on every call.
    ''' </summary>
    Public ReadOnly Property sWebPageRootFinal() As String
            Get
            If msWebPageRootFinal = "" Then
                msWebPageRootFinal = oClientInfo.sWebPageRoot
            End If
            sWebPageRootFinal = msWebPageRootFinal
            End Get
    End Property

    ''' <summary>
    ''' Uses SysOptions.sWebRootName with True for the SSL root, memoized in the same way as the
    ''' non-SSL root.
    ''' </summary>
    Public ReadOnly Property sWebPageRootSSLFinal() As String
            Get
            If msWebPageRootSSLFinal = "" Then
                msWebPageRootSSLFinal = SysOptions.sWebRootName(True, oClientInfo.sAppName)
            End If
            sWebPageRootSSLFinal = msWebPageRootSSLFinal
            End Get
    End Property

    Public sGroupTree As String
    Public lCurrentFormatID As Integer
    Public lCurrentSiteTypeID As Integer
    Public lCurrentGroupID As Integer
    Public lCurrentSiteID As Integer
    Public lCurrentLayoutID As Integer
    Public oCurrentDataView As DataView

    Public bReloadConfig As Boolean
    Public sCMSTitle As String

    Public lCustomerStatusID As Integer
    Public lDivisionStatusID As Integer

    Private msLanguageInternal As String
    ''' <summary>
    ''' Reads the "InternalLanguage" general property with "D" as the default, and memoizes it while
    ''' the value is non-empty.
    ''' </summary>
    Public ReadOnly Property sLanguageInternal() As String
            Get
            If msLanguageInternal = "" Then
                msLanguageInternal = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage", "D")
            End If
            sLanguageInternal = msLanguageInternal
            End Get
    End Property

    Public sCMSID As String

    Public bModal As Boolean
    Public bNoFormTag As Boolean
    Public bOnlyThisSite As Boolean

    Public sASPInclude As String
    Public sScriptOnload As String
    Friend sStatusLink As String
    Friend sStatusLinkStatus As String
    Friend sStatusLinkValue As String
    Friend sStatusTree As String
    Friend colLinks As New dorrador.Sys.Tools.Collection
    Friend mcolStatusHistory As New dorrador.Sys.Tools.Collection
    Public sBodyScript As String
    Public sTransferHTML As String

    ''' <summary>
    ''' A nonzero group ID loads the group's SiteGroupTree into sGroupTree and copies it to
    ''' sGroupTreeOrig. Setting 0 clears sGroupTree but leaves sGroupTreeOrig unchanged. oClientInfo
    ''' must be set before assigning a nonzero ID.
    ''' </summary>
    Public Property lGroupID() As Integer
        Get
            Return mlGroupID
        End Get
        Set(ByVal Value As Integer)
            mlGroupID = Value
            If mlGroupID <> 0 Then
                sGroupTree = gsGetDBValue(oClientInfo, "SiteGroupTree", "tdCMSSiteGroups", "SiteGroupID=" & mlGroupID, , wfcDSCMSSites)
                sGroupTreeOrig = sGroupTree
            Else
                sGroupTree = ""
            End If
        End Set
    End Property
        ''' <summary>
        ''' Builds a SQL condition that matches every ancestor prefix of the group tree path. Tree
        ''' "1.5.9." splits to "1","5","9","", and the loop stops before the last element, giving "(
        ''' sitegrouptree = '1.' or sitegrouptree = '1.5.' or sitegrouptree = '1.5.9.')", with each
        ''' value passed through gsStr2Sql. For a path without a trailing dot such as "1.5", only
        ''' "1." is used.
        ''' </summary>
        Public ReadOnly Property sCacheTreeClause() As String
        Get
            Dim alNodeStack() As String
            Dim i As Integer
            Dim sClause As String
            Dim sNode As String
            Dim sGroupTreeLocal As String
            On Error GoTo ErrorLabel

            ' The cache key includes lCurrentGroupID and sGroupTree. If either changes, a new
            ' clause is built rather than reusing a stale one.
            sCacheTreeClause = mcolCacheTreeClause.Item("TreeClause" & Me.lCurrentGroupID & "_" & sGroupTree)

            Exit Property

ErrorLabel:
            Dim sWhere As String
            Dim sTree As String

            sClause = ""
            sTree = ""

            ' When lCurrentGroupID is nonzero, the tree is read from the database for that group,
            ' and sGroupTree only takes part in the cache key. When it is zero, the clause comes
            ' from sGroupTree.
            If Not lCurrentGroupID = 0 Then
                sGroupTreeLocal = gsGetDBValue(oClientInfo, "SiteGroupTree", "tdCMSSiteGroups", "SiteGroupID=" & Me.lCurrentGroupID, , wfcDSCMSSites)
                If Not sGroupTreeLocal = "" Then
                    alNodeStack = Split(sGroupTreeLocal, ".")
                Else
                    sWhere = "tdCMSSiteGroups.SiteGroupID=" & Me.lCurrentGroupID
                    alNodeStack = Split(sGroupTreeLocal, ".")
                End If
            Else
                alNodeStack = Split(Me.sGroupTree, ".")
            End If


            ' An empty tree splits into a single empty element, so UBound is 0 and the loop body
            ' never runs.
            For i = 0 To UBound(alNodeStack) - 1
                sTree = sTree & alNodeStack(i) & "."
                If Not sClause = "" Then
                    sClause = sClause & " or "
                End If
                sClause = sClause & " sitegrouptree = " & gsStr2Sql(sTree)
            Next i

            ' With no ancestors, the result depends on lSiteID rather than lCurrentSiteID. For
            ' lSiteID = 0 it is "1=1", which matches all rows; otherwise it is "1=2", which
            ' matches none.
            If Not sClause = "" Then
                sCacheTreeClause = "(" & sClause & ")"
            Else
                If lSiteID = 0 Then
                    sCacheTreeClause = "1=1"
                Else
                    sCacheTreeClause = "1=2"
                End If
            End If

            mcolCacheTreeClause.Add(sCacheTreeClause, "TreeClause" & Me.lCurrentGroupID & "_" & sGroupTree)

        End Get
    End Property

        ''' <summary>
        ''' Uses SysOptions.sWebRootName with False and memoizes it. IsNullOrEmpty treats Nothing
        ''' and "" alike, so an empty result is fetched again on the next read.
        ''' </summary>
        Public ReadOnly Property sWebPageRootFinalComplete() As String
            Get
            If String.IsNullOrEmpty(msWebPageRootFinalComplete) Then
                msWebPageRootFinalComplete = SysOptions.sWebRootName(False, oClientInfo.sAppName)
            End If
            sWebPageRootFinalComplete = msWebPageRootFinalComplete
        End Get
    End Property

    ''' <summary>
    ''' Backs sCacheTreeClause. The field is initialised when the instance is constructed, even
    ''' though it is declared after the property that uses it.
    ''' </summary>
    Private mcolCacheTreeClause As New dorrador.Sys.Tools.Collection


End Class
