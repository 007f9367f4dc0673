' Renders one CMS page for an ASP.NET request as an HTML string and, through gbWriteTable, writes
' it to the response. gsGetCMS runs a fixed pipeline over one ASPCMSInfo that every private helper
' reads and mutates: maintenance check, form parameter parsing, config restore from the client
' value "CMSConfig", site and group resolution with permission checks, status updates, add-in
' actions before rendering, page assembly, add-in actions after rendering, config save, and a
' final placeholder replacement pass. Several stages are wrapped in SysEvents before/after events,
' and a veto from any of them ends the request with an empty string. The add-ins run before
' rendering are kept in mcolActions so the same instances run again after rendering.
' gsGetCMSDirekt is a shorter path that renders a given site without actions or config
' persistence.
Imports dorrador.Sys
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Document
Imports System.Web
Imports dorrador.FrontendSystem.AspTools
Imports dorrador.BusinessTasks.CMS
Imports System.Threading

''' <summary>
''' Holds state between the two action passes of a render: mcolActions is filled by the
''' before-actions pass and replayed by the after-actions pass, so both passes must run on the same
''' instance.
''' </summary>
Public Class ASPCMSMain
    ''' <summary>
    ''' Add-in objects keyed by their ActionClass name; created empty in the constructor, filled by
    ''' mbRunAction(oInfo, False) and iterated by mbRunAction(oInfo, True).
    ''' </summary>
    Private mcolActions As Collection
#Region " Public "
    ''' <summary>
    ''' Passing site and group 0 lets mbInitInfo take SiteID/GroupID from the query string or fall
    ''' back to the configured start site or start group.
    ''' </summary>
    Public Function gbWriteTable(ByVal oClientInfo As Data.ClientInfo, ByVal oRequest As HttpRequest, ByVal oServer As HttpServerUtility, ByVal oResponse As HttpResponse) As Boolean
        Return gbWriteTable(oClientInfo, oRequest, oServer, oResponse, 0, 0)
    End Function
    ''' <summary>
    ''' Same as the full overload without a preset property bag, so the saved config alone fills
    ''' oCMSInfos.
    ''' </summary>
    Public Function gbWriteTable(ByVal oClientInfo As Data.ClientInfo, ByVal oRequest As HttpRequest, ByVal oServer As HttpServerUtility, _
    ByVal oResponse As HttpResponse, ByVal lSiteID As Integer, _
     ByVal lSiteGroupID As Integer) As Boolean
        Return gbWriteTable(oClientInfo, oRequest, oServer, oResponse, lSiteID, lSiteGroupID, Nothing)
    End Function
    ''' <summary>
    ''' Builds the ASPCMSInfo from the request objects, renders through gsGetCMS and writes any
    ''' non-empty result. gsGetCMS catches its own errors and returns an empty string, so this
    ''' returns True in that case too; only an exception escaping gsGetCMS is logged and gives
    ''' False.
    ''' </summary>
    Public Function gbWriteTable(ByVal oClientInfo As Data.ClientInfo, ByVal oRequest As HttpRequest, ByVal oServer As HttpServerUtility, _
   ByVal oResponse As HttpResponse, ByVal lSiteID As Integer, _
    ByVal lSiteGroupID As Integer, ByVal oInitInfo As DynamicObject) As Boolean

        Dim sChunk As String
        Dim oFS As New FastString
        Dim oInfo As New ASPCMSInfo

        oInfo.oClientInfo = oClientInfo
        oInfo.oRequest = oRequest
        oInfo.oServer = oServer
        oInfo.oResponse = oResponse
        Try
            ' bSSL is read later by the document filling step and by the search-engine link
            ' builder to choose the SSL web root.
            oInfo.bSSL = ToolFunctions.gbSSLRequest(oInfo.oRequest)
            ' A caller-supplied bag replaces oCMSInfos before the config is loaded; mbLoadConfig
            ' only adds keys that are not present yet, so preset values win over the saved ones.
            If oInitInfo IsNot Nothing Then
                oInfo.oCMSInfos = oInitInfo
            End If
            sChunk = gsGetCMS(oInfo, lSiteID, lSiteGroupID)
            If sChunk <> "" Then
                ' An empty result is not written, so a failed or aborted render leaves the
                ' response body untouched.
                oInfo.oResponse.Write(sChunk)
            End If
            Return True
        Catch ex As ThreadAbortException
            Return True
        Catch ex As Exception
            oInfo.oClientInfo.LogSysEvent("CMS Fehler:" & ex.Message & "---" & ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Overloads up to the six-argument form fill every missing flag with False.
    ''' </summary>
    Public Function gsGetCMS(ByVal oInfo As ASPCMSInfo) As String
        Return gsGetCMS(oInfo, 0, 0, False, False, False)
    End Function
    Public Function gsGetCMS(ByVal oInfo As ASPCMSInfo, ByVal lSiteID As Integer, ByVal lSiteGroupID As Integer) As String
        Return gsGetCMS(oInfo, lSiteID, lSiteGroupID, False, False, False)
    End Function
    Public Function gsGetCMS(ByVal oInfo As ASPCMSInfo, ByVal lSiteID As Integer, ByVal lSiteGroupID As Integer, ByVal bOnlyThisSite As Boolean) As String
        Return gsGetCMS(oInfo, lSiteID, lSiteGroupID, bOnlyThisSite, False, False)
    End Function
    Public Function gsGetCMS(ByVal oInfo As ASPCMSInfo, ByVal lSiteID As Integer, ByVal lSiteGroupID As Integer, ByVal bOnlyThisSite As Boolean, ByVal bIsWorkplace As Boolean) As String
        Return gsGetCMS(oInfo, lSiteID, lSiteGroupID, bOnlyThisSite, bIsWorkplace, False)
    End Function
    ''' <summary>
    ''' Main pipeline. bOnlyThisSite keeps query-string SiteID/GroupID from overriding the caller
    ''' and, with both IDs zero, leaves the page without a site. bIsWorkplace replaces the
    ''' configured CSS and script includes with a fixed set. bIsGoogleGadget drops the
    ''' HTML/HEAD/BODY wrapper and inlines the styles of the formats actually used. Every failure
    ''' path returns an empty string; details go to the system log and, for event vetoes, to
    ''' oErrors.
    ''' </summary>
    Public Function gsGetCMS(ByVal oInfo As ASPCMSInfo, ByVal lSiteID As Integer, ByVal lSiteGroupID As Integer, ByVal bOnlyThisSite As Boolean, ByVal bIsWorkplace As Boolean, ByVal bIsGoogleGadget As Boolean) As String
        Dim oFS As New FastString
        Dim sMain As String
        Dim sMaintenance As String
        Dim sMessage As String
        Dim oFS2 As New FastString
        Dim sChunk As String

        sMessage = ""

        Try

            ' These caller values are final unless mbInitInfo finds both IDs zero and
            ' bOnlyThisSite False, in which case the query string supplies them.
            oInfo.bOnlyThisSite = bOnlyThisSite
            oInfo.lSiteID = lSiteID
            oInfo.lGroupID = lSiteGroupID

            'Wartungsarbeiten prüfen
            If oInfo.bMobile = False Then
                sMaintenance = msGetMaintenance(oInfo)
            Else
                sMaintenance = msGetMaintenanceMobile(oInfo)
            End If
            ' A maintenance text short-circuits the whole pipeline before parameters or config are
            ' touched, so nothing is saved for this request.
            If Not String.IsNullOrEmpty(sMaintenance) Then
                oFS.bAppend("<HTML>")
                oFS.bAppend("<HEAD>")
                oFS.bAppend("<TITLE>")
                oFS.bAppend(Dictionary.gsTranslate(oInfo.oClientInfo, "Wartungsarbeiten", oInfo.sLanguage))
                oFS.bAppend("</TITLE>")
                oFS.bAppend("<meta HTTP-EQUIV=""Content-Type"" CONTENT=""text/html; CHARSET=utf-8"">")
                oFS.bAppend("</HEAD>" & vbCrLf)
                ' The body tag and body script come from the ASPCMSInfo defaults here, because
                ' mbInitInfo has not run yet.
                oFS.bAppend("<BODY LEFTMARGIN=""0"" RIGHTMARGIN=""0"" TOPMARGIN=""0"" BOTTOMMARGIN=""0"" " & oInfo.sBodyTag & " " & oInfo.sBodyScript & " >" & vbCrLf)
                oFS.bAppend(sMaintenance)
                oFS.bAppend("</BODY>" & vbCrLf)
                oFS.bAppend("</HTML>")
                Return oFS.sString
            End If

            ' colFormParameter built here is read by mbSetStatusFields and mbRunAction;
            ' mStatusLoad, called from mbInitInfo, adds further entries to it, so this must run
            ' first.
            If Not mbInitParameter(oInfo) Then
                oInfo.oClientInfo.LogSysEvent("CMS Fehler mbInitParameter:")
                Return String.Empty
            End If

            'EventObject initialisieren
            If Not SysEvents.gbRaiseBeforeEventObject(oInfo.oClientInfo, "CMS", "LoadConfig", "", oInfo, sMessage) Then
                oInfo.oClientInfo.oErrors.bAdd(0, sMessage, , PublicEnums.wfEnumErrorTypes.wfTypeError)
                oInfo.oClientInfo.LogSysEvent("CMS Fehler gbRaiseBeforeEventObject LoadConfig:" & sMessage)
                Return String.Empty
            End If

            ' Config must be restored before mbInitInfo, which reads NeedLogin and the LogIn IDs
            ' through the permission helpers and compares script-include anchors against
            ' properties of oCMSInfos.
            mbLoadConfig(oInfo)

            'EventObject initialisieren
            If Not SysEvents.gbRaiseAfterEventObject(oInfo.oClientInfo, "CMS", "LoadConfig", "", oInfo, sMessage) Then
                oInfo.oClientInfo.oErrors.bAdd(0, sMessage, , PublicEnums.wfEnumErrorTypes.wfTypeError)
                oInfo.oClientInfo.LogSysEvent("CMS Fehler gbRaiseAfterEventObject LoadConfig:" & sMessage)
                Return ""
            End If


            ' Resolves mode, language, site, group and permissions. On failure the exception text
            ' has been added to oErrors and is logged from sErrText.
            If Not mbInitInfo(oInfo) Then
                oInfo.oClientInfo.LogSysEvent("CMS Fehler mbInitInfo:" & oInfo.oClientInfo.oErrors.sErrText)
                Return ""
            End If
            'EventObject initialisieren
            If Not SysEvents.gbRaiseAfterEventObject(oInfo.oClientInfo, "CMS", "InitInfo", "", oInfo, sMessage) Then
                oInfo.oClientInfo.oErrors.bAdd(0, sMessage, , PublicEnums.wfEnumErrorTypes.wfTypeError)
                oInfo.oClientInfo.LogSysEvent("CMS Fehler gbRaiseAfterEventObject InitInfo:" & sMessage)
                Return ""
            End If
            ' An ancestor group marked for redirect with a nonzero RedirectSiteGroupID takes over.
            ' The site is cleared so the target group's page is rendered instead of a site of the
            ' old group.
            If oInfo.lGroupID <> 0 Then
                Dim lNewID As Integer
                lNewID = mlGetRedirectGroup(oInfo)
                If lNewID <> 0 Then
                    oInfo.lGroupID = lNewID
                    oInfo.lSiteID = 0
                End If
            End If

            ' Optional binding of the stored config to one client address. mbLoadConfig records
            ' UserHostAddress on the first request; when UseIPCheck is set, a later request from
            ' another address gets only the translated error text, and no config is saved for it.
            If DataMethods.gbGetDBValue(oInfo.oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName=" & DataTools.gsStr2Sql("UseIPCheck"), False) Then
                If oInfo.oCMSInfos.sProp("UserHostAddress", "").Length > 0 Then

                    If oInfo.oCMSInfos.sProp("UserHostAddress", "") <> oInfo.oRequest.UserHostAddress Then
                        Return Dictionary.gsTranslateUserLanguage(oInfo.oClientInfo, "Ungültige Sitzungsinformationen", oInfo.sLanguage)
                    End If
                End If
            End If

            ' Applies CMSSetStatus_ form values before the default check below, so a value set by
            ' the form counts as an existing status.
            If Not mbSetStatusFields(oInfo) Then
                oInfo.oClientInfo.LogSysEvent("CMS Fehler mbSetStatusFields:")
                Return ""
            End If
            ' Status -1 and -2 hold the site and group stored at the end of the previous render.
            ' Defaults are applied only when both are empty, which is the first render with this
            ' config.
            If Not String.IsNullOrEmpty(ASPCMSFunctions.gsStatusGetValue(oInfo, -1)) OrElse Not String.IsNullOrEmpty(ASPCMSFunctions.gsStatusGetValue(oInfo, -2)) Then
            Else
                mbSetDefaultStatus(oInfo)
            End If

            'Zufallsvariable berechnen
            Dim orsNew As Data.FastRecordset
            Dim orsRandom As Data.FastRecordset
            ' Lists every status that has rows in tdCMSStatusRandom. For each one, a single random
            ' value is picked and written into that status on every request.
            orsNew = DataMethods.gfrsGetFastRecordset(oInfo.oClientInfo, "StatusID", "tdCMSStatus", "EXISTS(SELECT StatusID FROM tdCMSStatusRandom WHERE StatusID=tdCMSStatus.StatusID)")
            orsRandom = Nothing
            Dim sNewValue As String = String.Empty
            Dim lRandom As Integer = 0
            ' One Random instance serves every status in the loop, so all draws of this request
            ' come from one sequence.
            Dim oRandom As New System.Random
            While Not orsNew.EOF
                orsRandom = DataMethods.gfrsGetFastRecordset(oInfo.oClientInfo, "RandomValue", "tdCMSStatusRandom", "StatusID=" & orsNew.Fields(0).sValue)
                If Not orsRandom.EOF Then
                    ' Next(0, n) returns 0 to n-1; with three candidate rows, lRandom is 0, 1 or
                    ' 2.
                    lRandom = oRandom.Next(0, orsRandom.RecordCount)

                    ' Advances until AbsolutePosition equals the drawn index or the end is
                    ' reached.
                    While orsRandom.AbsolutePosition <> lRandom And Not orsRandom.EOF
                        orsRandom.MoveNext()
                    End While
                    ' Random values may contain CMS placeholders, so they are resolved through the
                    ' site before being stored.
                    sNewValue = oInfo.oSite.sReplaceCMSInfo(oInfo, orsRandom.Fields(0).sValue)
                    ASPCMSFunctions.gbStatusSetValue(oInfo, orsNew.Fields(0).lValue, sNewValue)
                    orsRandom.Close()
                End If
                orsNew.MoveNext()
            End While
            orsNew.Close()

            ' SSLSwitch drives a two-request flow. The first render caches its HTML in the
            ' PortalCache client value and redirects to HTTPS; the next request finds the flag
            ' still set and serves the cached HTML. Without a cached page, the flag is dropped
            ' here so the page renders normally.
            If String.IsNullOrEmpty(ClientValues.gsGetClientValue(oInfo.oClientInfo, "PortalCache")) Then
                oInfo.oCMSInfos.gbRemoveProperty("SSLSwitch")
            End If

            If Not oInfo.oCMSInfos.bProp("SSLSwitch") Then

                ' After resolution neither a site nor a group is left, so only the translated
                ' no-permission text becomes the body.
                If oInfo.lGroupID = 0 And oInfo.lSiteID = 0 Then
                    oFS2.bAppend(Dictionary.gsTranslateUserLanguage(oInfo.oClientInfo, "Sie haben keine Berechtigung.", oInfo.sLanguage))
                ElseIf Not oInfo.bModal Then

                    If Not SysEvents.gbRaiseBeforeEventObject(oInfo.oClientInfo, "CMS", "ActionBefore", "", oInfo, sMessage) Then
                        oInfo.oClientInfo.oErrors.bAdd(0, sMessage, , PublicEnums.wfEnumErrorTypes.wfTypeError)
                        oInfo.oClientInfo.LogSysEvent("CMS Fehler gbRaiseBeforeEventObject ActionBefore:" & sMessage)
                        Return ""
                    End If

                    'Action
                    If Not mbRunAction(oInfo, False) Then
                        Return ""
                    End If

                    Dim bNoPermission As Boolean

                    ' Permission is checked again after the actions because an add-in may have
                    ' changed the login state or the target site and group. mbProcessPermission
                    ' receives no login IDs here, so it reads LoginSiteID and LoginSiteGroupID
                    ' from the general properties.
                    bNoPermission = mbCheckSitePermission(oInfo)

                    mbProcessPermission(oInfo, bNoPermission)

                    If Not SysEvents.gbRaiseAfterEventObject(oInfo.oClientInfo, "CMS", "ActionBefore", "", oInfo, sMessage) Then
                        oInfo.oClientInfo.oErrors.bAdd(0, sMessage, , PublicEnums.wfEnumErrorTypes.wfTypeError)
                        oInfo.oClientInfo.LogSysEvent("CMS Fehler gbRaiseAfterEventObject ActionBefore:" & sMessage)
                        Return ""
                    End If

                    ' On bReloadConfig the property bag is thrown away and rebuilt from the saved
                    ' config, navigation returns to the start site (or start group when no start
                    ' site is set), and default statuses are applied again.
                    If oInfo.bReloadConfig Then
                        oInfo.oCMSInfos = New DynamicObject
                        mbLoadConfig(oInfo)
                        If oInfo.lStartSite <> 0 Then
                            oInfo.lSiteID = oInfo.lStartSite
                            oInfo.lGroupID = 0
                        Else
                            oInfo.lSiteID = 0
                            oInfo.lGroupID = oInfo.lStartSiteGroup
                        End If
                        ' Current IDs are kept in step with the reset navigation.
                        oInfo.lCurrentGroupID = oInfo.lGroupID
                        oInfo.lCurrentSiteID = oInfo.lSiteID
                        mbSetDefaultStatus(oInfo)
                    End If


                    ' Status -4, -5 and -6 expose the site, group and language of this render to
                    ' content placeholders; they are set after actions and permission handling, so
                    ' they hold the final values.
                    ASPCMSFunctions.gbStatusSetValue(oInfo, -4, oInfo.lSiteID)
                    ASPCMSFunctions.gbStatusSetValue(oInfo, -5, oInfo.lGroupID)
                    ASPCMSFunctions.gbStatusSetValue(oInfo, -6, oInfo.sLanguage)
                    ' When a customer status is configured and holds a nonzero value, that value
                    ' becomes Global_CustomerID in the bag and in the DataView session cache.
                    If oInfo.lCustomerStatusID <> 0 Then
                        If ASPCMSFunctions.glStatusGetValue(oInfo, oInfo.lCustomerStatusID) <> 0 Then
                            oInfo.oCMSInfos.Prop("Global_CustomerID") = ASPCMSFunctions.glStatusGetValue(oInfo, oInfo.lCustomerStatusID)
                            oInfo.oClientInfo.oSessionCache.gbSetValue("DataView", "Info", "Global_CustomerID", oInfo.oCMSInfos.lProp("Global_CustomerID"))
                        End If
                    End If
                    ' Same mirroring for the division: the bag receives the status text, the
                    ' session cache receives the property read as a number.
                    If oInfo.lDivisionStatusID <> 0 Then
                        If ASPCMSFunctions.glStatusGetValue(oInfo, oInfo.lDivisionStatusID) <> 0 Then
                            oInfo.oCMSInfos.Prop("Global_DivisionNr") = ASPCMSFunctions.gsStatusGetValue(oInfo, oInfo.lDivisionStatusID)
                            oInfo.oClientInfo.oSessionCache.gbSetValue("DataView", "Info", "Global_DivisionNr", oInfo.oCMSInfos.lProp("Global_DivisionNr"))
                        End If
                    End If
                    ' A logging failure aborts the render with an empty string.
                    If Not ASPCMSGoogle.gbWriteLog(oInfo) Then
                        Return ""
                    End If

                    ' GroupTree is published into the bag before rendering so the site can use it.
                    oInfo.oCMSInfos.Prop("GroupTree") = oInfo.sGroupTree
                    oFS2.bAppend(oInfo.oSite.sGetSite(oInfo, oInfo.lSiteID))
                Else
                    oFS2.bAppend("<iframe width=""100%"" height=""100%"" frameborder=""no"" ")
                    oFS2.bAppend("id=""frmDetails"" name=""frmDetails"" ")
                    oFS2.bAppend("src=""" & ASPCMSFunctions.gsActionCMS(oInfo) & """></iframe>")
                End If

                ' Mode 4, when the EnableXMLView property allows it, returns the property bag as
                ' XML instead of the page. No after actions run and no config is saved.
                If oInfo.lMode = 4 AndAlso oInfo.bEnableXMLView Then
                    oFS.bAppend("<?xml version=""1.0"" encoding=""utf-8"" ?>")
                    oFS.bAppend(DynamicObjectTools.gsXml(oInfo.oCMSInfos))
                    Return oFS.sString
                End If

                ' Mode 6 adds two fixed scripts and an onload snippet that sets msClientID and
                ' msWebPageRoot; Login_ClientID takes precedence over the session client ID. Mode
                ' 6 also triggers the nested form check before global replacement.
                If oInfo.lMode = 6 Then
                    ASPCMSFunctions.gbAddScriptInclude(oInfo, "/CMS/Scripts/Default.js")
                    ASPCMSFunctions.gbAddScriptInclude(oInfo, "/IE50/js/wfWindow.js")

                    If oInfo.oCMSInfos.sProp("Login_ClientID", "") <> "" Then
                        oInfo.sScriptOnload = oInfo.sScriptOnload & " msClientID='" & oInfo.oCMSInfos.sProp("Login_ClientID", "") & "'; msWebPageRoot='" & oInfo.oClientInfo.sWebPageRoot & "';"
                    Else
                        oInfo.sScriptOnload = oInfo.sScriptOnload & " msClientID='" & oInfo.oClientInfo.sClientID & "'; msWebPageRoot='" & oInfo.oClientInfo.sWebPageRoot & "';"
                    End If
                End If

                ' Head skeleton. wfCacheCMSTitle and $Metatags$ are placeholders filled in
                ' msReplaceGlobalInfo, after rendering, so title and meta tags reflect the final
                ' site and group.
                If Not bIsGoogleGadget Then
                    oFS.bAppend("<HTML>")
                    oFS.bAppend(oInfo.sASPInclude)
                    oFS.bAppend("<HEAD>")
                    oFS.bAppend("<TITLE>")
                    oFS.bAppend(oInfo.wfCacheCMSTitle)
                    oFS.bAppend("</TITLE>")
                    oFS.bAppend(oInfo.sHeaderTag)

                    oFS.bAppend("<meta HTTP-EQUIV=""Content-Type"" CONTENT=""text/html; CHARSET=utf-8"">")
                    oFS.bAppend("$Metatags$")


                End If


                If Not bIsGoogleGadget Then
                    ' The stylesheet path contains the encrypted name of the current database, so
                    ' each database gets its own uploaded CMS stylesheet.
                    oFS.bAppend("<link REL=""stylesheet"" TYPE=""text/css"" HREF=""" & oInfo.wfCacheWebPageRoot & "/CustomUpload/" & StringFunctions.gsEncryptString(oInfo.oClientInfo.oClientProperties.sCurrentDatabase) & "/Webshop/CMSStype.css"">")
                Else
                    ' A gadget has no head, so only the styles of the formats found in the
                    ' rendered body oFS2 are inlined.
                    Dim oFormat As New ASPCMSFormat
                    Dim sFormatsUsed As String
                    sFormatsUsed = oFormat.gsGetFormatsUsed(oInfo.oClientInfo, oFS2.sString)
                    oFS.bAppend(oFormat.sFormatStyle(oInfo, sFormatsUsed))
                    oFormat = Nothing
                End If
                ' Workplace pages use a fixed set of stylesheets and scripts and inline JavaScript
                ' globals instead of the configured includes.
                If (bIsWorkplace) Then
                    oFS.bAppend("<link REL=""stylesheet"" TYPE=""text/css"" HREF=""" & oInfo.wfCacheWebPageRoot & "/css/wfStyleTree.css"">")
                    oFS.bAppend("<link REL=""stylesheet"" TYPE=""text/css"" HREF=""" & oInfo.wfCacheWebPageRoot & "/css/wfStyleDefault.css"">")
                    oFS.bAppend("<link REL=""stylesheet"" TYPE=""text/css"" HREF=""" & oInfo.wfCacheWebPageRoot & "/css/wfStyleDialogTable.css"">")
                    oFS.bAppend("<link REL=""stylesheet"" TYPE=""text/css"" HREF=""" & oInfo.wfCacheWebPageRoot & "/css/wfStyleBrowserTable.css"">")

                    oFS.bAppend("<script LANGUAGE=""JavaScript"" SRC=""" & oInfo.wfCacheWebPageRoot & "/ie50/js/wfWindow.js""></script>")
                    oFS.bAppend("<script LANGUAGE=""JavaScript"" SRC=""" & oInfo.wfCacheWebPageRoot & "/ie50/js/wfXMLTools.js""></script>")
                    oFS.bAppend("<script LANGUAGE=""JavaScript"" SRC=""" & oInfo.wfCacheWebPageRoot & "/ie50/js/wfWindowDefaults.js""></script>")
                    oFS.bAppend("<script LANGUAGE=""JavaScript"" SRC=""" & oInfo.wfCacheWebPageRoot & "/ie50/js/wfAspTreeView.js""></script>")
                    oFS.bAppend("<script LANGUAGE=""JavaScript"" SRC=""" & oInfo.wfCacheWebPageRoot & "/ie50/js/wfAspResize.js""></script>")
                    oFS.bAppend("<script LANGUAGE=""JavaScript"" SRC=""" & oInfo.wfCacheWebPageRoot & "/ie50/js/wfAspCalendar.js""></script>" & vbCrLf)
                    oFS.bAppend("<script LANGUAGE=""JavaScript"" SRC=""" & oInfo.wfCacheWebPageRoot & "/ie50/system/menu/sysmainmenu.js""></script>" & vbCrLf)

                    oFS.bAppend("<SCRIPT Language=""Javascript"">" & vbCrLf)
                    oFS.bAppend("var msClientID='" & oInfo.wfCacheClientID & "';" & vbCrLf)
                    oFS.bAppend("var msWebPageRoot='" & oInfo.wfCacheWebPageRoot & "';" & vbCrLf)

                    oFS.bAppend("var mbSSLRequest=" & StringFunctions.LCase(DataTypeFunctions.gsCStr(ToolFunctions.gbSSLRequest(oInfo.oRequest))) & ";" & vbCrLf)
                    ' Takes the second character of 0.1 converted to text, so the page gets the
                    ' decimal separator of the server's text conversion, for example "." from
                    ' "0.1".
                    oFS.bAppend("var msDecimalSignHeader='" & StringFunctions.Mid(0.1, 2, 1) & "';" & vbCrLf)
                    oFS.bAppend("</SCRIPT>" & vbCrLf)
                Else
                    ' Outside the workplace, the includes collected during mbInitInfo and
                    ' rendering are emitted here, after rendering, so includes added by the site
                    ' are included.
                    oFS.bAppend(msGetCSSLinks(oInfo))
                    oFS.bAppend(msGetScriptIncludes(oInfo))
                End If
                If Not bIsGoogleGadget Then
                    oFS.bAppend("</HEAD>" & vbCrLf)
                    oFS.bAppend("<BODY LEFTMARGIN=""0"" RIGHTMARGIN=""0"" TOPMARGIN=""0"" BOTTOMMARGIN=""0"" " & oInfo.sBodyTag & " " & oInfo.sBodyScript & " >" & vbCrLf)
                    ' Hidden link table for search engines; empty unless bUseSearchEngine.
                    oFS.bAppend(msGetLinks(oInfo)) 'Suchmaschine
                End If
                oFS.bAppend(oFS2.sString)

                If Not bIsGoogleGadget Then
                    oFS.bAppend("</BODY>" & vbCrLf)
                    oFS.bAppend("</HTML>")
                End If

                ' The assembled page goes into sTransferHTML so ActionAfter add-ins and event
                ' handlers can read or replace it; it is read back into sMain below.
                oInfo.sTransferHTML = oFS.sString

                ' Only non-modal renders replay the add-ins and persist state. The order matters:
                ' after actions, then the last site and group into status -1/-2 and the raw Status
                ' query string into -10, then removal of auto-reset properties, then saving the
                ' bag.
                If Not oInfo.bModal Then
                    If Not SysEvents.gbRaiseBeforeEventObject(oInfo.oClientInfo, "CMS", "ActionAfter", "", oInfo, sMessage) Then
                        oInfo.oClientInfo.oErrors.bAdd(0, sMessage, , PublicEnums.wfEnumErrorTypes.wfTypeError)
                        oInfo.oClientInfo.LogSysEvent("CMS Fehler gbRaiseBeforeEventObject ActionAfter:" & sMessage)
                        Return ""
                    End If
                    If Not mbRunAction(oInfo, True) Then
                        oInfo.oClientInfo.LogSysEvent("CMS Fehler mbRunAction")
                        Return ""
                    End If
                    If Not SysEvents.gbRaiseAfterEventObject(oInfo.oClientInfo, "CMS", "ActionAfter", "", oInfo, sMessage) Then
                        oInfo.oClientInfo.oErrors.bAdd(0, sMessage, , PublicEnums.wfEnumErrorTypes.wfTypeError)
                        oInfo.oClientInfo.LogSysEvent("CMS Fehler gbRaiseAfterEventObject ActionAfter:" & sMessage)
                        Return ""
                    End If

                    ASPCMSFunctions.gbStatusSetValue(oInfo, -1, oInfo.lSiteID)
                    ASPCMSFunctions.gbStatusSetValue(oInfo, -2, oInfo.lGroupID)
                    ASPCMSFunctions.gbStatusSetValue(oInfo, -10, oInfo.oRequest.QueryString("Status"))

                    ' Auto-reset properties are removed before saving so they never reach the
                    ' stored config and live for one request only.
                    mbAutoResetFields(oInfo)
                    mbSaveConfig(oInfo)
                End If

                If Not SysEvents.gbRaiseBeforeEventObject(oInfo.oClientInfo, "CMS", "GlobalReplace", "", oInfo, sMessage) Then
                    oInfo.oClientInfo.oErrors.bAdd(0, sMessage, , PublicEnums.wfEnumErrorTypes.wfTypeError)
                    oInfo.oClientInfo.LogSysEvent("CMS Fehler gbRaiseBeforeEventObject GlobalReplace:" & sMessage)
                    Return ""
                End If


                sMain = oInfo.sTransferHTML

                ' When the page asked for HTTPS and this request is plain HTTP, the browser is
                ' redirected to the SSL action URL for the same site and group.
                If oInfo.oCMSInfos.bProp("SSLSwitch") Then
                    If oInfo.oRequest.ServerVariables("HTTPS") <> "on" Then
                        'Redirect
                        sChunk = ASPCMSFunctions.gsActionCMS(oInfo, oInfo.lSiteID, oInfo.lGroupID, True)
                        ' msReplaceGlobalInfo has not run yet, so the client ID and SSL root
                        ' placeholders in the redirect URL are replaced by hand.
                        sChunk = StringFunctions.Replace(sChunk, oInfo.wfCacheClientID, oInfo.oClientInfo.sClientID, )
                        sChunk = StringFunctions.Replace(sChunk, oInfo.sWebPageRootSSL, oInfo.sWebPageRootSSLFinal, )

                        ' The page is cached with its placeholders still in place; the next
                        ' request runs the global replacement on it.
                        dorrador.Sys.Data.ClientValues.gbSetClientValue(oInfo.oClientInfo, "PortalCache", sMain)
                        Try
                            ' Redirect ends the response with ThreadAbortException, which is
                            ' turned into an empty result here.
                            oInfo.oResponse.Redirect(sChunk)
                        Catch ex As ThreadAbortException
                            Return ""
                        End Try
                    End If
                End If
            Else
                ' Second request of the SSL flow: the flag is dropped and the cached page is
                ' served once. mbLoadConfig raised the page call ID, but this branch saves no
                ' config; decrementing puts back the value saved by the first request (saved 6,
                ' loaded as 7, back to 6).
                oInfo.oCMSInfos.gbRemoveProperty("SSLSwitch")
                sMain = dorrador.Sys.Data.ClientValues.gsGetClientValue(oInfo.oClientInfo, "PortalCache")
                dorrador.Sys.Data.ClientValues.gbClearClientValue(oInfo.oClientInfo, "PortalCache")
                oInfo.lCurrentPageCallID = oInfo.lCurrentPageCallID - 1
            End If

            ' Mode 6 marks nested forms in the page before placeholders are replaced.
            If oInfo.lMode = 6 Then
                mCheckFormTags(oInfo, sMain)
            End If

            ' bFinal True resolves the web root placeholder with sWebPageRootFinal.
            sMain = msReplaceGlobalInfo(oInfo, sMain, True)

            Return sMain

        Catch ex As ThreadAbortException
            Return ""
        Catch exp As Exception
            oInfo.oClientInfo.LogSysEvent("CMS Fehler:" & exp.Message & "---" & exp.ToString)
            Return ""
        End Try

    End Function
    Public Function gsGetCMSDirekt(ByVal oInfo As ASPCMSInfo, ByVal lSiteID As Integer, ByVal lSiteGroupID As Integer) As String
        Return gsGetCMSDirekt(oInfo, lSiteID, lSiteGroupID, True)
    End Function
    ''' <summary>
    ''' Renders one site or group directly: no maintenance check, no form parameters, no config load
    ''' or save and no actions. With bComplete the result is a full document whose format styles are
    ''' computed from the assembled HTML, and ClientID= links are rewritten to CMS=&lt;database&gt;;
    ''' without it a minimal wrapper with the script includes is returned.
    ''' </summary>
    Public Function gsGetCMSDirekt(ByVal oInfo As ASPCMSInfo, ByVal lSiteID As Integer, ByVal lSiteGroupID As Integer, ByVal bComplete As Boolean) As String
        Dim oFS As New FastString
        Dim sFinalHTML As String
        Dim sHTMLForOutput As String
        Dim sFormatsUsed As String
        Dim sFormatStyles As String
        Dim lLocalSiteGroup As Integer
        ' For a site, the group is its MainSiteGroupID when that is set, otherwise the caller's
        ' group; with site 0 the caller's IDs are used unchanged.
        If lSiteID <> 0 Then
            oInfo.lSiteID = lSiteID
            lLocalSiteGroup = DataMethods.glGetDBValue(oInfo.oClientInfo, "MainSiteGroupID", "tdCMSSites", "SiteID=" & lSiteID)
            If lLocalSiteGroup <> 0 Then
                oInfo.lGroupID = lLocalSiteGroup
            Else
                oInfo.lGroupID = lSiteGroupID
            End If
        Else
            oInfo.lSiteID = lSiteID
            oInfo.lGroupID = lSiteGroupID
        End If
        ' Both IDs are nonzero or explicitly zero here, so mbInitInfo does not read SiteID/GroupID
        ' from the query string.
        If Not mbInitInfo(oInfo) Then
            oInfo.oClientInfo.LogSysEvent("CMS Fehler mbInitInfo:" & oInfo.oClientInfo.oErrors.sErrText)
            Return ""
        End If

        ' mbInitInfo read the general properties for the query-string CMSID; from here on, CMSID 1
        ' is used.
        oInfo.sCMSID = "1"

        ' Covers the case where mbInitInfo left the language empty, by using the internal
        ' language.
        If oInfo.sLanguage = "" Then
            oInfo.sLanguage = oInfo.sLanguageInternal
        End If
        If Not ASPCMSGoogle.gbWriteLog(oInfo) Then
            Return ""
        End If

        ' The site and group are already set on oInfo; the argument passed to sGetSite is 0.
        sFinalHTML = oInfo.oSite.sGetSite(oInfo, 0)

        If Not bComplete Then
            oFS.bAppend("<HTML>")
            oFS.bAppend(msGetScriptIncludes(oInfo))
            oFS.bAppend(sFinalHTML)
            oFS.bAppend("</HTML>")
            sHTMLForOutput = oFS.sString
        Else
            oFS.bAppend("<HTML>")
            oFS.bAppend(oInfo.sASPInclude)
            oFS.bAppend("<HEAD>")
            ' $FormatCSS$ reserves the spot for styles that can only be chosen once the body is
            ' known.
            oFS.bAppend("$FormatCSS$" & vbCrLf)
            oFS.bAppend("</HEAD>" & vbCrLf)
            oFS.bAppend("<BODY LEFTMARGIN=""0"" RIGHTMARGIN=""0"" TOPMARGIN=""0"" BOTTOMMARGIN=""0"" " & oInfo.sBodyTag & " " & oInfo.sBodyScript & " >" & vbCrLf)

            oFS.bAppend(msGetScriptIncludes(oInfo))
            oFS.bAppend(sFinalHTML)
            oFS.bAppend("</BODY>" & vbCrLf)
            oFS.bAppend("</HTML>")
            ' Format usage is read from the complete document, then the placeholder is replaced
            ' with the matching styles.
            sFormatsUsed = oInfo.oFormat.gsGetFormatsUsed(oInfo.oClientInfo, oFS.sString)
            sFormatStyles = oInfo.oFormat.sFormatStyle(oInfo, sFormatsUsed)
            oFS.bReplace("$FormatCSS$", sFormatStyles)
            sHTMLForOutput = oFS.sString
        End If

        ' bFinal False resolves the web root placeholder through SysOptions.sWebRootName instead
        ' of sWebPageRootFinal.
        sHTMLForOutput = msReplaceGlobalInfo(oInfo, sHTMLForOutput, False)

        If bComplete Then
            ' Links carrying the session client ID are rewritten to name the database, e.g.
            ' "ClientID=<id>" becomes "CMS=<database>".
            sHTMLForOutput = StringFunctions.Replace(sHTMLForOutput, "ClientID=" & oInfo.oClientInfo.sClientID, "CMS=" & oInfo.oClientInfo.oClientProperties.sCurrentDatabase, )
        End If

        Return sHTMLForOutput

    End Function
#End Region
#Region " Private "
    ''' <summary>
    ''' Rebuilds colFormParameter for this request. A Button query value becomes a parameter with
    ''' value "-1", as if that button had been posted. Form fields whose names start with CMD (any
    ''' case) are keyed by the text before the first dot, so "cmdSave.x" and "cmdSave.y" become one
    ''' entry "cmdSave" and the first one wins. Other fields keep their full name. Multiple values
    ''' of one field are joined with "$;$". Any exception gives False.
    ''' </summary>
    Private Function mbInitParameter(ByVal oInfo As ASPCMSInfo) As Boolean
        Dim sStringParts() As String
        Dim sMyValue As String
        Dim sPostValue As String
        Dim oParam As ASPCMSParameter
        Dim oFS As New FastString
        Try
            oInfo.colFormParameter = New Collection

            ' Without a request there is nothing to parse; the empty collection still counts as
            ' success.
            If oInfo.oRequest Is Nothing Then
                Return True
            End If

            sPostValue = oInfo.oRequest.QueryString("Button")
            If Not String.IsNullOrEmpty(sPostValue) Then
                oParam = New ASPCMSParameter
                oParam.sKey = sPostValue
                oParam.sValue = "-1"
                ' The Button entry is skipped when the key is already present.
                If Not oInfo.colFormParameter.bItemExists(sPostValue) Then
                    oInfo.colFormParameter.Add(oParam, sPostValue)
                End If
            End If

            For Each sMyValue In oInfo.oRequest.Form
                oParam = New ASPCMSParameter
                sStringParts = StringFunctions.Split(sMyValue, ".")
                If StringFunctions.UCase(StringFunctions.Left(sMyValue, 3)) = "CMD" Then
                    oFS.bClear()
                    oParam.sKey = sStringParts(0)
                    Dim sstringvalues() As String = oInfo.oRequest.Form.GetValues(sMyValue)
                    For i = 0 To UBound(sstringvalues)
                        ' The separator is added only when text has already been collected: values
                        ' "a","b" give "a$;$b", while "","b" give "b".
                        If Not (String.IsNullOrEmpty(oFS.sString)) Then oFS.bAppend("$;$")
                        oFS.bAppend(sstringvalues(i))
                    Next i
                    oParam.sValue = oFS.sString()
                    ' The existence check keeps the first of several fields that share a prefix
                    ' before the dot.
                    If Not oInfo.colFormParameter.bItemExists(sStringParts(0)) Then
                        oInfo.colFormParameter.Add(oParam, sStringParts(0))
                    End If

                Else
                    oFS.bClear()
                    oParam.sKey = sMyValue
                    Dim sstringvalues() As String = oInfo.oRequest.Form.GetValues(sMyValue)
                    For i = 0 To UBound(sstringvalues)
                        If Not (String.IsNullOrEmpty(oFS.sString)) Then oFS.bAppend("$;$")
                        oFS.bAppend(sstringvalues(i))
                    Next i
                    oParam.sValue = oFS.sString()
                    oInfo.colFormParameter.Add(oParam, oParam.sKey)
                    ' The posted page call ID is recorded from the first value of the PageCallID
                    ' field.
                    If sMyValue = "PageCallID" Then
                        oInfo.lLastPageCallID = DataTypeFunctions.glCInt(oParam.sFirstValue)
                    End If
                End If
                oParam = Nothing
            Next sMyValue

            Return True
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Applies posted fields named CMSSetStatus_&lt;StatusID&gt;[_&lt;Type&gt;_&lt;Arg&gt;] to the
    ''' status store. A value of "--EMPTY--" is skipped. Only statuses flagged EnableSetStatus are
    ''' written; any other attempt is logged with its ID and nothing changes. Type DateDiff stores
    ''' the number of days from the date in the fourth part to the posted date; any other type
    ''' stores the posted value. Always returns True.
    ''' </summary>
    Private Function mbSetStatusFields(ByVal oInfo As ASPCMSInfo) As Boolean
        Dim sStringParts() As String
        Dim bEnable As Boolean
        Dim sType As String = ""
        Dim lID As String = ""
        Dim sValue As String
        Dim oParam As ASPCMSParameter
        For Each oParam In oInfo.colFormParameter
            If StringFunctions.Left(oParam.sKey, 13) = "CMSSetStatus_" Then
                sStringParts = StringFunctions.Split(oParam.sKey, "_")
                If oParam.sValue <> "--EMPTY--" Then
                    Try
                        ' A failed lookup counts as not enabled.
                        bEnable = DataMethods.gbGetDBValue(oInfo.oClientInfo, "EnableSetStatus", "tdCMSStatus", "StatusID=" & DataTypeFunctions.glCInt(sStringParts(1)))
                    Catch ex As Exception
                        bEnable = False
                    End Try
                    ' A missing third or fourth key part is not an error; it stays empty.
                    sType = ""
                    lID = ""
                    ' sType is read before lID, so a key with only a third part still gets its
                    ' type.
                    Try
                        sType = sStringParts(2)
                        lID = sStringParts(3)
                    Catch ex As Exception

                    End Try
                    Select Case sType
                        Case "DateDiff"
                            sValue = DataTypeFunctions.gsCStr(DataTypeFunctions.DateDiff("d", DataTypeFunctions.gdtCDateToday(lID), DataTypeFunctions.gdtCDateToday(oParam.sValue)))
                        Case Else
                            sValue = oParam.sValue
                    End Select

                    If bEnable Then
                        ASPCMSFunctions.gbStatusSetValue(oInfo, DataTypeFunctions.glCInt(sStringParts(1)), sValue)
                    Else
                        oInfo.oClientInfo.LogSysEvent(Dictionary.gsTranslate(oInfo.oClientInfo, "Es wurde versucht einem nicht freigegenen Status einen Wert zuzuweisen. StatusID:") & DataTypeFunctions.glCInt(sStringParts(1)))
                    End If
                End If

            End If
        Next
        Return True

    End Function
    ''' <summary>
    ''' Fills oInfo from the query string and the general properties of the CMS. Mode, Modal,
    ''' Language, CMSID, Status and TreeMode come from the query; SiteID and GroupID come from it
    ''' only when the caller gave none and bOnlyThisSite is False. Then the language is resolved,
    ''' mobile overrides are applied, a missing site or group falls back to the start site or start
    ''' group, and login redirection is applied. Exceptions go to oErrors and give False.
    ''' </summary>
    Private Function mbInitInfo(ByVal oInfo As ASPCMSInfo) As Boolean
        Dim sStringParts() As String
        Dim bNoPermission As Boolean
        Dim orsProps As Data.Recordset
        Dim lLoginSiteID As Integer
        Dim lLoginSiteGroupID As Integer
        Dim sDefaultLanguage As String = ""
        Dim sScript As String = ""
        Dim sLink As String = ""
        Dim sScriptID As String = ""
        Dim lMBMSiteGroupLogin As Integer
        Dim lMBMSiteLogin As Integer
        Dim lMBMStartSite As Integer
        Dim lMBMStartSiteGroup As Integer
        Dim bUseBrowserLanguage As Boolean = False
        Dim sCSSBrowser() As String = Nothing
        Dim sCSSBrowserName As String = String.Empty
        Try

            With oInfo

                If oInfo.oRequest IsNot Nothing Then

                    .lMode = DataTypeFunctions.glCInt(oInfo.oRequest.QueryString("Mode"))
                    .bModal = DataTypeFunctions.gbCBool(oInfo.oRequest.QueryString("Modal"))

                    If Not oInfo.bOnlyThisSite And oInfo.lSiteID = 0 And oInfo.lGroupID = 0 Then
                        .lSiteID = DataTypeFunctions.glCInt(oInfo.oRequest.QueryString("SiteID"))
                        .lGroupID = DataTypeFunctions.glCInt(oInfo.oRequest.QueryString("GroupID"))
                    End If
                    .sLanguage = oInfo.oRequest.QueryString("Language")

                    .sCMSID = oInfo.oRequest.QueryString("CMSID")

                    ' Status and TreeMode carry encrypted payloads. mStatusLoad may add synthetic
                    ' button parameters to colFormParameter for mbRunAction.
                    mStatusLoad(oInfo, oInfo.oRequest.QueryString("Status"))
                    mTreeLoad(oInfo, oInfo.oRequest.QueryString("TreeMode"))


                End If

                ' Mode -1 is treated like mode 0.
                If .lMode = -1 Then .lMode = 0

                If String.IsNullOrEmpty(.sCMSID) Then
                    .sCMSID = "1"
                End If

                ' Checked before the property loop. A denied site or group is cleared here, and
                ' the result is handed to mbProcessPermission further down.
                bNoPermission = mbCheckSitePermission(oInfo)

                ' Every general property of this CMSID is read; known names fill oInfo fields or
                ' locals, and each row is also copied into the bag as TEMP_<name>. mbSaveConfig
                ' skips TEMP-prefixed names, so these copies are rebuilt on every request.
                orsProps = DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "*", "tdCMSGeneralProperties", "CMSID=" & DataTools.gsStr2Sql(.sCMSID))

                While Not orsProps.EOF
                    Select Case orsProps.Fields("PropertyName").sValue
                        Case "PageTitle" : .sCMSTitle = orsProps.Fields("PropertyValue").sValue
                        Case "StartSiteID" : .lStartSite = orsProps.Fields("PropertyValue").lValue
                        Case "StartSiteGroupID" : .lStartSiteGroup = orsProps.Fields("PropertyValue").lValue
                        Case "Logging" : .bLogging = orsProps.Fields("PropertyValue").bValue
                        Case "InternalLogging" : .bInternalLogging = orsProps.Fields("PropertyValue").bValue

                        Case "LoginSiteID" : lLoginSiteID = orsProps.Fields("PropertyValue").lValue
                        Case "LoginSiteGroupID" : lLoginSiteGroupID = orsProps.Fields("PropertyValue").lValue
                        Case "MobileStartSiteID" : lMBMStartSite = orsProps.Fields("PropertyValue").lValue
                        Case "MobileStartSiteGroupID" : lMBMStartSiteGroup = orsProps.Fields("PropertyValue").lValue
                        Case "DefaultLanguage" : sDefaultLanguage = orsProps.Fields("PropertyValue").sValue
                        Case "BodyTag" : .sBodyTag = orsProps.Fields("PropertyMemo").sValue
                        Case "UseScript"
                            .bUseScript = True
                        Case "EnableXMLView" : .bEnableXMLView = orsProps.Fields("PropertyValue").bValue

                        Case "UseSearchEngine" : .bUseSearchEngine = orsProps.Fields("PropertyValue").bValue
                        Case "CustomerStatusID" : .lCustomerStatusID = orsProps.Fields("PropertyValue").lValue
                        Case "DivisionStatusID" : .lDivisionStatusID = orsProps.Fields("PropertyValue").lValue
                        Case "PrefixSearchEngine" : .sPrefixSearchEngine = orsProps.Fields("PropertyValue").sValue
                        Case "TranslateMode" : .bUseContextTranslation = orsProps.Fields("PropertyValue").bValue
                        Case "HeaderTag" : .sHeaderTag = orsProps.Fields("PropertyMemo").sValue
                        Case "UseBrowserLanguage" : bUseBrowserLanguage = orsProps.Fields("PropertyValue").bValue

                        Case "MBMSiteGroupLogin" : lMBMSiteGroupLogin = orsProps.Fields("PropertyValue").lValue
                        Case "MBMSiteLogin" : lMBMSiteLogin = orsProps.Fields("PropertyValue").lValue

                        Case "HostLogging" : .bHostLogging = orsProps.Item("PropertyValue").bValue
                    End Select
                    .oCMSInfos.Prop("TEMP_" & orsProps.Fields("PropertyName").sValue) = orsProps.Fields("PropertyValue").sValue
                    ' ScriptInclude* values have the form "script$;$anchorProperty$;$link".
                    ' Without an anchor the script is always included; with an anchor, only when
                    ' the bag property named by the anchor equals link. A value with fewer parts
                    ' leaves sScriptID empty through the catch, so the script is included
                    ' unconditionally.
                    If StringFunctions.Left(orsProps.Fields("PropertyName").sValue, 13) = "ScriptInclude" Then
                        sStringParts = StringFunctions.Split(orsProps.Fields("PropertyValue").sValue, "$;$")
                        Try
                            sScript = sStringParts(0)
                            sScriptID = sStringParts(1)
                            sLink = sStringParts(2)
                        Catch ex As Exception
                            sScriptID = ""
                        End Try
                        If String.IsNullOrEmpty(sScriptID) Then
                            'immer (kein Anker vorhanden)
                            ASPCMSFunctions.gbAddScriptInclude(oInfo, sScript)
                        ElseIf .oCMSInfos.sProp(sScriptID) = sLink Then
                            'nur, wenn cmdID den dazu passenden Link hat
                            ASPCMSFunctions.gbAddScriptInclude(oInfo, sScript)
                        End If
                    ElseIf StringFunctions.Left(orsProps.Fields("PropertyName").sValue, 16) = "CSSScriptInclude" Then
                        sStringParts = StringFunctions.Split(orsProps.Fields("PropertyValue").sValue, "$;$")
                        Try
                            sScript = sStringParts(0)
                            sCSSBrowser = StringFunctions.Split(sScript, ";")
                            If sCSSBrowser.Length > 1 Then
                                sCSSBrowserName = sCSSBrowser(0)
                                sScript = sCSSBrowser(1)
                            End If
                            sScriptID = sStringParts(1)
                            sLink = sStringParts(2)
                        Catch ex As Exception
                            sScriptID = ""
                        End Try
                        If String.IsNullOrEmpty(sScriptID) Then
                            'immer (kein Anker vorhanden)
                            If String.IsNullOrEmpty(sCSSBrowserName) OrElse ASPCMSFunctions.gbIsCurrentBrowser(oInfo, sCSSBrowserName) Then
                                ASPCMSFunctions.gbAddCSSLinks(oInfo, sScript)
                            ElseIf sCSSBrowserName = "Other" Then
                                ASPCMSFunctions.gbAddCSSLinks(oInfo, sScript)
                            End If
                        ElseIf .oCMSInfos.sProp(sScriptID) = sLink Then
                            'nur, wenn cmdID den dazu passenden Link hat
                            If String.IsNullOrEmpty(sCSSBrowserName) OrElse ASPCMSFunctions.gbIsCurrentBrowser(oInfo, sCSSBrowserName) Then
                                ASPCMSFunctions.gbAddCSSLinks(oInfo, sScript)
                            ElseIf sCSSBrowserName = "Other" Then
                                ASPCMSFunctions.gbAddCSSLinks(oInfo, sScript)
                            End If
                        End If
                    End If
                    orsProps.MoveNext()
                End While
                orsProps.Close()

                .bUseScript = True

            End With 'oInfo

            ' Language fallback order: the query language if listed in tdCMSShowLanguages, then
            ' the browser language when UseBrowserLanguage is set, then DefaultLanguage, then
            ' sLanguageInternal. The result is published to the session cache as
            ' Global_UserLanguage.
            If Not DataMethods.gbDBExists(oInfo.oClientInfo, "ShowLanguage", "tdCMSShowLanguages", "ShowLanguage=" & DataTools.gsStr2Sql(oInfo.sLanguage)) Then
                oInfo.sLanguage = ""
            End If
            If String.IsNullOrEmpty(oInfo.sLanguage) Then
                If bUseBrowserLanguage Then
                    oInfo.sLanguage = ASPCMSFunctions.gsGetBrowserLanguage(oInfo)
                End If

                If oInfo.sLanguage.Length = 0 Then
                    oInfo.sLanguage = sDefaultLanguage
                End If
            End If
            If String.IsNullOrEmpty(oInfo.sLanguage) Then
                oInfo.sLanguage = oInfo.sLanguageInternal
            End If
            oInfo.oClientInfo.oSessionCache.gbSetValue("DataView", "Info", "Global_UserLanguage", oInfo.sLanguage)


            'SiteGroupID, SiteID beim Starten ermitteln
            If oInfo.bMobile = True And (Not (lMBMStartSite = 0) Or Not (lMBMStartSiteGroup = 0)) And oInfo.lSiteID = 0 And oInfo.lGroupID = 0 Then
                If lMBMStartSite <> 0 Then
                    If oInfo.lSiteID = 0 Then
                        oInfo.lSiteID = lMBMStartSite
                    End If
                Else
                    If oInfo.lGroupID = 0 Then
                        oInfo.lGroupID = lMBMStartSiteGroup
                    End If
                End If
            End If

            ' Mobile pages never get search-engine links. When either mobile login ID is
            ' configured, both mobile values replace the regular login targets, including a zero.
            If oInfo.bMobile Then
                oInfo.bUseSearchEngine = False
                oInfo.sPrefixSearchEngine = ""
                If lMBMSiteLogin <> 0 OrElse lMBMSiteGroupLogin <> 0 Then
                    lLoginSiteGroupID = lMBMSiteGroupLogin
                    lLoginSiteID = lMBMSiteLogin
                End If
            End If
            ' Skipped only when bOnlyThisSite is set and both IDs are zero; then the page stays
            ' without a site, and gsGetCMS later shows the no-permission text.
            If Not oInfo.bOnlyThisSite Or oInfo.lSiteID <> 0 Or oInfo.lGroupID <> 0 Then
                ' Start site first; the start group only when no start site is configured.
                If oInfo.lSiteID = 0 And oInfo.lGroupID = 0 Then
                    If Not oInfo.lStartSite = 0 Then
                        If oInfo.lSiteID = 0 Then
                            oInfo.lSiteID = oInfo.lStartSite
                        End If
                    Else
                        If oInfo.lGroupID = 0 Then
                            oInfo.lGroupID = oInfo.lStartSiteGroup
                            oInfo.lSiteID = 0
                        End If
                    End If
                End If

                ' A False result means mbProcessPermission fell back to the start page;
                ' initialization still counts as successful.
                If Not mbProcessPermission(oInfo, bNoPermission, lLoginSiteID, lLoginSiteGroupID) Then Return True

            Else
                oInfo.lSiteID = 0
                oInfo.lGroupID = 0
            End If



            Return True

        Catch exp As Exception

            ' The caller logs oErrors.sErrText and aborts the render.
            oInfo.oClientInfo.oErrors.bAdd(exp.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Before rendering (bAfter False), each posted CMD parameter is looked up by InternalName in
    ''' the site type fields joined to their classes. The class's ActionClass and
    ''' BusinessTaskFullName produce an add-in through oAddinClass, and the add-in runs and is
    ''' stored in mcolActions keyed by class. If no button produced an add-in, each posted
    ''' FormSiteTypeClass&lt;id&gt; parameter runs its class's add-in instead. After rendering
    ''' (bAfter True), only the stored add-ins run again. Any add-in returning False stops the pass
    ''' with False.
    ''' </summary>
    Private Function mbRunAction(ByVal oInfo As ASPCMSInfo, ByVal bAfter As Boolean) As Boolean
        Dim oParam As ASPCMSParameter
        Dim oAction As dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin.ICMSAddin
        Dim orsActions As Data.Recordset
        Dim sClass As String
        Dim sFunctionCall As String


        If Not bAfter Then
            For Each oParam In oInfo.colFormParameter
                If StringFunctions.UCase(StringFunctions.Left(oParam.sKey, 3)) = "CMD" Then
                    orsActions = DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "*", "tdCMSSiteTypeClasses inner join tdCMSSiteTypeFields ON tdCMSSiteTypeClasses.SiteTypeClassID=tdCMSSiteTypeFields.SiteTypeClassID", "Internalname=" & DataTools.gsStr2Sql(oParam.sKey))
                    If Not orsActions.EOF Then
                        sClass = orsActions.Fields("ActionClass").sValue
                        sFunctionCall = orsActions.Fields("BusinessTaskFullName").sValue
                        ' The site type comes from the layout whose ID was posted in the
                        ' FormSiteTypeClass<SiteTypeClassID> field of the button's class.
                        oInfo.lCurrentSiteTypeID = DataMethods.glGetDBValue(oInfo.oClientInfo, "SiteTypeID", "tdCMSLayouts", "LayoutID=" & DataTypeFunctions.glCInt(DirectCast(oInfo.colFormParameter.Item("FormSiteTypeClass" & orsActions.Fields("SiteTypeClassID").sValue), ASPCMSParameter).sFirstValue))
                        orsActions.Close()

                        oAction = oInfo.oAddinClass(sClass, sFunctionCall)

                        If Not oAction Is Nothing Then
                            If Not oAction.gbRunAction(oInfo, bAfter) Then
                                oInfo.oClientInfo.LogSysEvent("Fehler in gbRunAction - BusinessTaskFullName:" & sFunctionCall & " in der DLL: " & sClass)
                                Return False
                            End If
                            mcolActions.Add(oAction, sClass)
                        ElseIf Not String.IsNullOrEmpty(sClass) Then
                            oInfo.oClientInfo.LogSysEvent("Fehler bei Erzeugung von Funktionscontainer - BusinessTaskFullName:" & sFunctionCall & " in der DLL: " & sClass)
                        End If
                    End If
                End If
            Next
            ' Fallback for forms posted without a recognised button, so the form's class can still
            ' react.
            If mcolActions.Count = 0 Then
                For Each oParam In oInfo.colFormParameter
                    If StringFunctions.Left(oParam.sKey, StringFunctions.Len("FormSiteTypeClass")) = "FormSiteTypeClass" Then
                        ' The class ID follows the fixed prefix: "FormSiteTypeClass12" gives 12,
                        ' which is also stored as lCurrentSiteTypeID.
                        oInfo.lCurrentSiteTypeID = DataTypeFunctions.glCInt(StringFunctions.Mid(oParam.sKey, StringFunctions.Len("FormSiteTypeClass") + 1))
                        orsActions = DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "*", "tdCMSSiteTypeClasses", "SiteTypeClassID = " & oInfo.lCurrentSiteTypeID)
                        If Not orsActions.EOF Then
                            sClass = orsActions.Fields("ActionClass").sValue
                            sFunctionCall = orsActions.Fields("BusinessTaskFullName").sValue
                            orsActions.Close()
                            oAction = oInfo.oAddinClass(sClass, sFunctionCall)


                            If Not oAction Is Nothing Then
                                If Not oAction.gbRunAction(oInfo, bAfter) Then
                                    Return False
                                End If
                                mcolActions.Add(oAction, sClass)
                            ElseIf Not String.IsNullOrEmpty(sClass) Then
                                oInfo.oClientInfo.LogSysEvent("Fehler bei Erzeugung von Funktionscontainer - BusinessTaskFullName:" & sFunctionCall & " in der DLL: " & sClass)
                            End If
                        End If
                    End If
                Next
            End If

        Else
            ' The same instances run again, so state an add-in kept from the before pass is still
            ' there.
            For Each oAction In mcolActions
                If Not oAction.gbRunAction(oInfo, bAfter) Then
                    Return False
                End If
            Next
        End If

        Return True
    End Function
    ''' <summary>
    ''' Serializes every bag property whose name does not start with TEMP (any case) as
    ''' &lt;Params&gt;&lt;Name&gt;value&lt;/Name&gt;...&lt;/Params&gt; and stores it in the
    ''' CMSConfig client value that mbLoadConfig reads. For a logged-in Employees entity with
    ''' Login_SaveState -1 and a nonzero AccountID, the same XML is also written to tdCMSCacheValues
    ''' for that account and contact. Always returns True.
    ''' </summary>
    Private Function mbSaveConfig(ByVal oInfo As ASPCMSInfo) As Boolean

        Dim oProp As DynamicObjectProperty
        Dim sXML As New FastString
        Dim sSQL As String
        Dim sMaskValue As String
        Dim sWork As String
        Dim lAccountID As Integer
        Dim lContactID As Integer

        sXML.bAppend("<Params>")
        For Each oProp In oInfo.oCMSInfos
            If StringFunctions.UCase(StringFunctions.Left(oProp.sName, 4)) <> "TEMP" Then
                sXML.bAppend("<" & oProp.sName & ">")
                ' Plain values are XML-encoded. A value already wrapped in CDATA has its inner
                ' text encoded and is wrapped again.
                If StringFunctions.Left(DataTypeFunctions.gsCStr(oProp.vntValue), 9) <> "<![CDATA[" Then
                    sXML.bAppend(XmlFunctions.gsXMLEncode(DataTypeFunctions.gsCStr(oProp.vntValue)))
                Else
                    sWork = DataTypeFunctions.gsCStr(oProp.vntValue)
                    ' Cuts the 9-character "<![CDATA[" prefix and the 3-character "]]>" suffix:
                    ' "<![CDATA[abc]]>" has length 15, so Mid from 10 for 15-3-9=3 characters
                    ' gives "abc".
                    sMaskValue = StringFunctions.Mid(sWork, 10, sWork.Length - 3 - 9)
                    sMaskValue = XmlFunctions.gsXMLEncode(sMaskValue)
                    sMaskValue = "<![CDATA[" & sMaskValue & "]]>"
                    sXML.bAppend(sMaskValue)
                End If
                sXML.bAppend("</" & oProp.sName & ">")
            End If
        Next
        sXML.bAppend("</Params>")

        ClientValues.gbSetClientValue(oInfo.oClientInfo, "CMSConfig", sXML.sString)

        If oInfo.oCMSInfos.sProp("Login_Entity", "") = "Employees" And oInfo.oCMSInfos.sProp("Login_SaveState", "") = "-1" Then
            lAccountID = oInfo.oCMSInfos.lProp("AccountID", 0)
            lContactID = oInfo.oCMSInfos.lProp("AccountSubID", 0)
            If lAccountID <> 0 Then
                ' The same key clause serves the delete and the memo update below, so exactly the
                ' row inserted for this account, contact and key receives the XML.
                sWork = "AddressID=$1$ and ContactID = $2$ and CacheKey = $3$"
                sWork = StringFunctions.Replace(sWork, "$1$", lAccountID)
                sWork = StringFunctions.Replace(sWork, "$2$", lContactID)
                sWork = StringFunctions.Replace(sWork, "$3$", "'CMSConfig'")
                ' Delete, then insert, then memo update: the insert creates the key row and
                ' gbUpdateMemo fills its CacheValues memo.
                DataMethods2.glDBDelete(oInfo.oClientInfo, "tdCMSCacheValues", sWork)

                sSQL = "INSERT tdCMSCacheValues(AddressID,ContactID,CacheKey) VALUES($1$,$2$,$3$)"
                sSQL = StringFunctions.Replace(sSQL, "$1$", lAccountID)
                sSQL = StringFunctions.Replace(sSQL, "$2$", lContactID)
                sSQL = StringFunctions.Replace(sSQL, "$3$", "'CMSConfig'")
                DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL)

                DataMethods2.gbUpdateMemo(oInfo.oClientInfo, "tdCMSCacheValues", "CacheValues", sXML.sString, sWork)
            End If
        End If

        Return True

    End Function
    ''' <summary>
    ''' Public entry for saving the current bag outside the render pipeline.
    ''' </summary>
    Public Function bSaveConfig(ByVal oInfo As ASPCMSInfo) As Boolean
        Return mbSaveConfig(oInfo)
    End Function
    ''' <summary>
    ''' Restores the bag for this request. When temp_CheckCacheValueImport is present, each
    ''' Status_&lt;id&gt; property is first copied into the status store. Saved CMSConfig values are
    ''' then added without overwriting properties that already exist, and Global_ names are mirrored
    ''' into the DataView session cache. Finally the page call counter is raised, cache values are
    ''' imported, the Current_* date and time properties are refreshed, and the client address is
    ''' recorded on first use.
    ''' </summary>
    Private Function mbLoadConfig(ByVal oInfo As ASPCMSInfo) As Boolean
        Dim sStringParts() As String
        Dim oProp As DynamicObjectProperty
        Dim oNode As XmlNode
        Dim oNodes As XmlNode
        Dim oDoc As XmlDocument
        Dim sMask As String

        If oInfo.oCMSInfos.bPropExists("temp_CheckCacheValueImport") Then
            For Each oProp In oInfo.oCMSInfos
                ' Only names of the form Status_<id> are used; e.g. "Status_12" sets status 12.
                sStringParts = StringFunctions.Split(oProp.sName, "_")
                If sStringParts(0) = "Status" Then
                    ASPCMSFunctions.gbStatusSetValue(oInfo, DataTypeFunctions.glCInt(sStringParts(1)), DataTypeFunctions.gsCStr(oProp.vntValue))
                End If
            Next
        End If

        sMask = ClientValues.gsGetClientValue(oInfo.oClientInfo, "CMSConfig")
        If Not String.IsNullOrEmpty(sMask) Then
            oDoc = New XmlDocument
            oDoc.loadXML(sMask)
            oNodes = oDoc.selectSingleNode("//Params")
            If Not oNodes Is Nothing Then
                For Each oNode In oNodes.childNodes
                    ' Existing properties win, so values preset through oInitInfo or set earlier
                    ' in this request are kept.
                    If Not oInfo.oCMSInfos.bPropExists(oNode.nodeName) Then
                        oInfo.oCMSInfos.Prop(oNode.nodeName) = oNode.text
                    End If
                    If StringFunctions.Left(oNode.nodeName, 7) = "Global_" Then
                        oInfo.oClientInfo.oSessionCache.gbSetValue("DataView", "Info", oNode.nodeName, oNode.text)
                    End If
                Next
            End If
        End If

        ' A stored PageCallID of 5 makes this request 6, and 6 is written back for the next save.
        oInfo.lCurrentPageCallID = oInfo.oCMSInfos.lProp("PageCallID") + 1
        oInfo.oCMSInfos.Prop("PageCallID") = oInfo.lCurrentPageCallID

        ASPCMSFunctions.gbImportCacheValues(oInfo)


        oInfo.oCMSInfos.Prop("Current_Date") = System.DateTime.Today
        oInfo.oCMSInfos.Prop("Current_DateShort") = DataTypeFunctions.gsFormatDate(System.DateTime.Today)
        oInfo.oCMSInfos.Prop("Current_TimeShort") = DataTypeFunctions.gsFormatDate(System.DateTime.Now, DataTypeFunctions.wfEnumDateFormats.wfShortTimeFormat)
        oInfo.oCMSInfos.Prop("Current_DateNextDay") = DataTypeFunctions.DateAdd("d", 1, System.DateTime.Today)

        oInfo.oCMSInfos.Prop("Current_TimeHour") = System.DateTime.Now.Hour
        ' Two-digit forms keep the last two characters of "0" plus the number: hour 7 gives "07",
        ' hour 14 gives "014" and then "14".
        oInfo.oCMSInfos.Prop("Current_TimeHour2") = StringFunctions.Right("0" & System.DateTime.Now.Hour, 2)

        oInfo.oCMSInfos.Prop("Current_TimeMinute") = System.DateTime.Now.Minute
        oInfo.oCMSInfos.Prop("Current_TimeMinute2") = StringFunctions.Right("0" & System.DateTime.Now.Minute, 2)

        oInfo.oCMSInfos.Prop("Current_TimeSecond") = System.DateTime.Now.Second
        oInfo.oCMSInfos.Prop("Current_TimeSecond2") = StringFunctions.Right("0" & System.DateTime.Now.Second, 2)


        ' SQL-ready date literals relative to today, for use in queries built from content
        ' placeholders.
        oInfo.oCMSInfos.Prop("Current_DateSQL") = DataTools.gsDate2Sql(System.DateTime.Today)
        oInfo.oCMSInfos.Prop("Current_DateNextDaySQL") = DataTools.gsDate2Sql(DataTypeFunctions.DateAdd("d", 1, System.DateTime.Today))
        oInfo.oCMSInfos.Prop("Current_DateLastDaySQL") = DataTools.gsDate2Sql(DataTypeFunctions.DateAdd("d", -1, System.DateTime.Today))
        oInfo.oCMSInfos.Prop("Current_DateNextWeekSQL") = DataTools.gsDate2Sql(DataTypeFunctions.DateAdd("d", 8, System.DateTime.Today))
        oInfo.oCMSInfos.Prop("Current_DateLastWeekSQL") = DataTools.gsDate2Sql(DataTypeFunctions.DateAdd("d", -7, System.DateTime.Today))
        oInfo.oCMSInfos.Prop("Current_DateNextMonthSQL") = DataTools.gsDate2Sql(DataTypeFunctions.DateAdd("m", 1, System.DateTime.Today))
        oInfo.oCMSInfos.Prop("Current_DateLastMonthSQL") = DataTools.gsDate2Sql(DataTypeFunctions.DateAdd("m", -1, System.DateTime.Today))

        oInfo.oCMSInfos.Prop("Current_Year") = System.DateTime.Today.Year
        oInfo.oCMSInfos.Prop("Current_Period") = oInfo.oClientInfo.oClientProperties.lCurrentPeriod

        ' Recorded once and kept through the saved config; gsGetCMS compares later requests
        ' against it when UseIPCheck is on.
        If oInfo.oCMSInfos.sProp("UserHostAddress", "").Length = 0 Then
            If oInfo.oRequest IsNot Nothing Then
                oInfo.oCMSInfos.Prop("UserHostAddress") = oInfo.oRequest.UserHostAddress
            End If
        End If

        Return True

    End Function
    ''' <summary>
    ''' Builds meta tags from tdcmsMetatags rows for site 0 or the current site and group 0 or the
    ''' current group, sorted by SiteID then GroupID descending, so rows of the specific site come
    ''' before generic ones. A row is skipped when its tag name equals that of the row just before
    ''' it, or when its value is null. Values are resolved through sReplaceCMSInfo.
    ''' </summary>
    Private Function msGetMetaInfo(ByVal oInfo As ASPCMSInfo) As String
        Dim oFS As New FastString
        Dim orsTags As Data.Recordset
        Dim oSite As New ASPCMSSite
        Dim sLastTagName As String = ""
        Dim sTagTemp As String = String.Empty
        orsTags = DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "*", "tdcmsMetatags", "(SiteID=0 or SiteID=" & oInfo.lSiteID & ") AND (GroupID=0 or GroupID=" & oInfo.lGroupID & ")", , "SiteID desc,GroupID desc")


        While Not orsTags.EOF

            ' Only the immediately preceding row is compared, so two rows with the same name are
            ' both emitted when other names sort between them.
            If sLastTagName <> orsTags.Fields("tagName").sValue Then
                If Not DataTypeFunctions.IsDBNull(orsTags.Fields("TagValue").Value) Then
                    oFS.bAppend("<meta ")
                    oFS.bAppend(orsTags.Fields("TagType").sValue)
                    oFS.bAppend("=""")
                    oFS.bAppend(orsTags.Fields("tagName").sValue)
                    oFS.bAppend(""" CONTENT=""")
                    sTagTemp = orsTags.Fields("TagValue").sValue
                    oFS.bAppend(oSite.sReplaceCMSInfo(oInfo, sTagTemp))

                    oFS.bAppend(""" > ")
                    oFS.bAppend(vbCrLf)
                End If
            End If

            sLastTagName = orsTags.Fields("tagName").sValue
            orsTags.MoveNext()
        End While

        orsTags.Close()
        Return oFS.sString


    End Function
    ''' <summary>
    ''' A site title wins over a group title, and each is translated for its category. When both are
    ''' empty, the PageTitle general property held in sCMSTitle stays the result.
    ''' </summary>
    Private Function msGetTitle(ByVal oInfo As ASPCMSInfo) As String
        Dim sTitle As String

        sTitle = ""
        If Not (oInfo.lGroupID = 0) Then
            sTitle = DataMethods.gsGetDBValue(oInfo.oClientInfo, "Title", "tdCMSSiteGroups", "SiteGroupID=" & oInfo.lGroupID)
            sTitle = ASPCMSFunctions.gsTranslatePortal(oInfo, sTitle, oInfo.lGroupID, ASPCMSInfo.wfEnumTranslationCategory.wfTranslationSiteGroup)
        End If
        If Not (oInfo.lSiteID = 0) Then
            sTitle = DataMethods.gsGetDBValue(oInfo.oClientInfo, "Title", "tdCMSSites", "SiteID=" & oInfo.lSiteID)
            sTitle = ASPCMSFunctions.gsTranslatePortal(oInfo, sTitle, oInfo.lSiteID, ASPCMSInfo.wfEnumTranslationCategory.wfTranslationSite)
        End If
        If Not String.IsNullOrEmpty(sTitle) Then
            oInfo.sCMSTitle = sTitle
        End If
        Return oInfo.sCMSTitle
    End Function
    ''' <summary>
    ''' Removes from the bag every property named by an action flagged AutoReset=-1, so such values
    ''' last for one request. A name written as "$Name$" loses its surrounding dollars: "$Search$"
    ''' removes "Search".
    ''' </summary>
    Private Function mbAutoResetFields(ByVal oInfo As ASPCMSInfo) As Boolean
        Dim orsStatus As Data.Recordset
        Dim sAction As String

        orsStatus = DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "*", "tdCMSSiteTypeClassActions", "AutoReset=-1")
        While Not orsStatus.EOF
            sAction = orsStatus("ActionText").sValue
            If StringFunctions.Left(sAction, 1) = "$" Then sAction = StringFunctions.Mid(sAction, 2)
            If StringFunctions.Right(sAction, 1) = "$" Then sAction = StringFunctions.Left(sAction, sAction.Length - 1)
            oInfo.oCMSInfos.gbRemoveProperty(sAction)
            orsStatus.MoveNext()
        End While
        orsStatus.Close()

        Return True

    End Function
    ''' <summary>
    ''' Maintenance text applies only to the user "shop" and only while the Maintenance general
    ''' property is -1; otherwise the result is empty and the page renders normally.
    ''' </summary>
    Private Function msGetMaintenance(ByVal oInfo As ASPCMSInfo) As String
        Dim sMaintenance As String = String.Empty
        If oInfo.oClientInfo.oClientProperties.sCurrentUser.ToLower <> "shop" Then
            Return String.Empty
        End If
        If GeneralProperties.glGetGeneralProperty(oInfo.oClientInfo, "Maintenance") = -1 Then
            sMaintenance = DataMethods.gsGetDBValue(oInfo.oClientInfo, "PropertyMemo", "tdGeneralPropertiesMemo", "PropertyName = 'Memo_Maintenance'")
        Else
            sMaintenance = String.Empty
        End If
        Return sMaintenance
    End Function
    ''' <summary>
    ''' Mobile counterpart reading the MBM switch and memo.
    ''' </summary>
    Private Function msGetMaintenanceMobile(ByVal oInfo As ASPCMSInfo) As String
        Dim sMaintenance As String = String.Empty
        If oInfo.oClientInfo.oClientProperties.sCurrentUser.ToLower <> "shop" Then
            Return String.Empty
        End If
        If GeneralProperties.glGetGeneralProperty(oInfo.oClientInfo, "MaintenanceMBM") = -1 Then
            sMaintenance = DataMethods.gsGetDBValue(oInfo.oClientInfo, "PropertyMemo", "tdGeneralPropertiesMemo", "PropertyName = 'Memo_MaintenanceMBM'")
        Else
            sMaintenance = String.Empty
        End If
        Return sMaintenance
    End Function
    ''' <summary>
    ''' Final pass over the page. Placeholders are replaced first, then content evaluation,
    ''' formatting and document filling, then the GlobalReplace after event may rewrite
    ''' sTransferHTML. Line breaks are stripped except in mode 8, and only afterwards are the wfReal
    ''' markers turned into real CR/LF, semicolon and quote, so line breaks placed on purpose
    ''' survive the stripping. A vetoed event yields an empty string.
    ''' </summary>
    Private Function msReplaceGlobalInfo(ByVal oInfo As ASPCMSInfo, ByVal sHTML As String, ByVal bFinal As Boolean) As String
        Dim sMessage As String = ""
        ASPCMSFunctions.gStatusLinkClear(oInfo, True)

        'Fenster Callback
        sHTML = StringFunctions.Replace(sHTML, oInfo.sReplaceCurrent, ASPCMSFunctions.gsActionCMS(oInfo))


        sHTML = StringFunctions.Replace(sHTML, oInfo.wfCacheClientID, oInfo.oClientInfo.sClientID, )
        sHTML = StringFunctions.Replace(sHTML, oInfo.wfCacheLanguage, oInfo.sLanguage, )
        sHTML = StringFunctions.Replace(sHTML, oInfo.wfCachePageCallID, oInfo.lCurrentPageCallID, )
        sHTML = ASPCMSFunctions.gsReplaceRefreshKey(oInfo, sHTML)
        sHTML = StringFunctions.Replace(sHTML, oInfo.sPageShop, oInfo.wfShopFile(True), )
        sHTML = StringFunctions.Replace(sHTML, oInfo.sPagePortal, oInfo.wfPortalFile(True), )
        sHTML = StringFunctions.Replace(sHTML, oInfo.sReplacePathApp, oInfo.sWebPageRoot & "/", )
        sHTML = StringFunctions.Replace(sHTML, oInfo.sReplacePathDoc, ASPCMSFunctions.gsGetPathPrefix(oInfo), )
        sHTML = StringFunctions.Replace(sHTML, oInfo.sReplaceEmpty2, "", )
        sHTML = StringFunctions.Replace(sHTML, oInfo.sReplaceEmpty, "", )
        ' Meta tags and title are built now, after rendering and permission handling, so they use
        ' the final site and group.
        sHTML = StringFunctions.Replace(sHTML, "$Metatags$", msGetMetaInfo(oInfo), )

        sHTML = StringFunctions.Replace(sHTML, oInfo.wfCacheCMSTitle, msGetTitle(oInfo))

        sHTML = StringFunctions.Replace(sHTML, oInfo.sWebPageRootSSL, oInfo.sWebPageRootSSLFinal)
        ' bFinal chooses between the final web root of this request and the web root of the
        ' application name.
        If bFinal Then
            sHTML = StringFunctions.Replace(sHTML, oInfo.wfCacheWebPageRoot, oInfo.sWebPageRootFinal, )
        Else

            sHTML = StringFunctions.Replace(sHTML, oInfo.wfCacheWebPageRoot, Data.SysOptions.sWebRootName(False, oInfo.oClientInfo.sAppName), )
        End If


        sHTML = StringFunctions.Replace(sHTML, oInfo.wfCacheOnLoadScript, oInfo.sScriptOnload, )
        ' Evaluation runs after all placeholders are resolved, so evaluated content sees real IDs,
        ' language and paths.
        sHTML = ASPCMSFunctions.gsEvalContent(oInfo, sHTML)
        sHTML = ASPCMSFunctions.gsFormatContent(oInfo, sHTML)
        sHTML = Document.DocDocumentsT.gsFillDocuments(oInfo.oClientInfo, sHTML, oInfo.bSSL)

        ' Handlers of the after event read and write the page through sTransferHTML, which is read
        ' back below.
        oInfo.sTransferHTML = sHTML
        If Not SysEvents.gbRaiseAfterEventObject(oInfo.oClientInfo, "CMS", "GlobalReplace", "", oInfo, sMessage) Then
            oInfo.oClientInfo.oErrors.bAdd(0, sMessage, , PublicEnums.wfEnumErrorTypes.wfTypeError)
            oInfo.oClientInfo.LogSysEvent("CMS Fehler gbRaiseAfterEventObject GlobalReplace:" & sMessage)
            Return ""
        End If

        sHTML = oInfo.sTransferHTML

        ' Mode 8 keeps the original line breaks.
        If oInfo.lMode <> 8 Then
            sHTML = StringFunctions.Replace(sHTML, vbCrLf, "")
        End If

        sHTML = StringFunctions.Replace(sHTML, oInfo.wfRealCrLf, vbCrLf)
        sHTML = StringFunctions.Replace(sHTML, oInfo.wfRealSemicolon, ";")
        sHTML = StringFunctions.Replace(sHTML, oInfo.wfRealQuot, """")


        Return sHTML
    End Function
    ''' <summary>
    ''' Scans the page for "&lt;FORM " openings. A form counts as nested when the next opening comes
    ''' before this form's next "&lt;/FORM". At the first nesting found, a CMSLayout.gif image whose
    ''' click calls gbCallSectionDesigner with the layout ID and name is inserted before the inner
    ''' form and before the outer form, and the scan stops. Each layout ID is read from the VALUE of
    ''' the first hidden FormSiteTypeClass input after the respective form opening.
    ''' </summary>
    Private Sub mCheckFormTags(ByVal oInfo As ASPCMSInfo, ByRef sHTML As String)
        Dim lNextFormStart As Integer
        Dim lFormEnd As Integer
        Dim lFormClose As Integer
        Dim lLayoutStart As Integer
        Dim lLayoutEnd As Integer
        Dim lLayoutID As Integer
        Dim sLayoutName As String
        Dim sHelperStr As String
        Dim sHelperTag As String
        Dim bOnlyFirstForm As Boolean = False
        lNextFormStart = 0
        lFormEnd = StringFunctions.InStr(lNextFormStart, sHTML, "<FORM ")
        oInfo.oClientInfo.LogSysEvent("Start Prüfung: Verschachtelte Formulare")
        ' The loop ends when no opening is left (lFormEnd becomes 0) or after the first marked
        ' nesting.
        Do While Not bOnlyFirstForm AndAlso lFormEnd > 0 AndAlso lNextFormStart <> lFormEnd
            'FORM Tag checken, ob verschachtelt
            lNextFormStart = StringFunctions.InStr(lFormEnd + 1, sHTML, "<FORM ")
            lFormClose = StringFunctions.InStr(lFormEnd + 1, sHTML, "</FORM")
            ' A form counts as nested when a next "<FORM " opening is found before this form's
            ' "</FORM" closing.
            If lNextFormStart > 0 AndAlso lNextFormStart < lFormClose Then
                oInfo.oClientInfo.LogSysEvent("Verschachtelte Formulare:" & StringFunctions.Mid(sHTML, lNextFormStart, lFormClose - lNextFormStart))
                lLayoutStart = StringFunctions.InStr(lNextFormStart, sHTML, "<INPUT Type=""HIDDEN"" ID=""FormSiteTypeClass")
                lLayoutStart = StringFunctions.InStr(lLayoutStart + 1, sHTML, "VALUE=""")
                lLayoutEnd = StringFunctions.InStr(lLayoutStart + 7, sHTML, """")
                lLayoutID = DataTypeFunctions.glCInt(StringFunctions.Mid(sHTML, lLayoutStart + 7, lLayoutEnd - lLayoutStart - 7))
                oInfo.oClientInfo.LogSysEvent("Layout:" & lLayoutID)
                sLayoutName = DataMethods.gsGetDBValue(oInfo.oClientInfo, "LayoutDesc", "tdCMSLayouts", "LayoutID=" & lLayoutID)
                sHelperTag = " Onclick=""gbCallSectionDesigner(1000," & lLayoutID & ",1,'" & sLayoutName & "');"" "


                ' The inner form lies behind the outer one, so it is marked first; the insertion
                ' then does not shift lFormEnd, which the second insertion uses.
                sHelperStr = StringFunctions.Left(sHTML, lNextFormStart - 1)
                sHelperStr = sHelperStr & "<IMG Src=""CMSLayout.gif"" " & sHelperTag & ">"
                sHelperStr = sHelperStr & StringFunctions.Mid(sHTML, lNextFormStart)

                sHTML = sHelperStr


                'aktuelles LayoutID
                lLayoutStart = StringFunctions.InStr(lFormEnd, sHTML, "<INPUT Type=""HIDDEN"" ID=""FormSiteTypeClass")
                lLayoutStart = StringFunctions.InStr(lLayoutStart + 1, sHTML, "VALUE=""")
                lLayoutEnd = StringFunctions.InStr(lLayoutStart + 7, sHTML, """")
                lLayoutID = DataTypeFunctions.glCInt(StringFunctions.Mid(sHTML, lLayoutStart + 7, lLayoutEnd - lLayoutStart - 7))
                oInfo.oClientInfo.LogSysEvent("Layout:" & lLayoutID)
                sLayoutName = DataMethods.gsGetDBValue(oInfo.oClientInfo, "LayoutDesc", "tdCMSLayouts", "LayoutID=" & lLayoutID)
                sHelperTag = " Onclick=""gbCallSectionDesigner(1000," & lLayoutID & ",1,'" & sLayoutName & "');"" "
                sHelperStr = StringFunctions.Left(sHTML, lFormEnd - 1)
                sHelperStr = sHelperStr & "<IMG Src=""CMSLayout.gif"" " & sHelperTag & ">"
                sHelperStr = sHelperStr & StringFunctions.Mid(sHTML, lFormEnd)
                sHTML = sHelperStr
                bOnlyFirstForm = True
            Else
                ' No nesting here, so the scan moves on to the next opening.
                lFormEnd = lNextFormStart
            End If
        Loop

        oInfo.oClientInfo.LogSysEvent("Ende Prüfung: Verschachtelte Formulare")

    End Sub
    ''' <summary>
    ''' When bUseSearchEngine is set, returns a hidden table: an H1 with the direct page name of the
    ''' current site from the master database (group 0 when a site is set), then one link per
    ''' colLinks key whose third "_" part is non-empty, e.g. "a_b_Products" gives Products.html
    ''' under /CMS/Page/ or under sPrefixSearchEngine. On the start site or start group the URL
    ''' rewriting index pages are appended. Otherwise returns an empty string.
    ''' </summary>
    Private Function msGetLinks(ByVal oInfo As ASPCMSInfo) As String
        Dim oLinks As New FastString
        Dim lSiteID As Integer
        Dim lSiteGroupID As Integer
        Dim sLink As String
        Dim sParts() As String
        Dim sInternetName As String
        Dim oFSLinks As New FastString
        Dim sKey As String
        Dim orsPages As Data.Recordset
        If oInfo.bUseSearchEngine Then
            'Pages
            lSiteID = DataTypeFunctions.glCInt(oInfo.lSiteID)
            lSiteGroupID = DataTypeFunctions.glCInt(oInfo.lGroupID)
            If Not lSiteID = 0 Then
                lSiteGroupID = 0
            End If
            oLinks.bAppend("<TABLE Style=""{display:none}"">")
            oLinks.bAppend("<TR>")
            oLinks.bAppend("<TD>")
            oLinks.bAppend("<H1>")
            oLinks.bAppend(DataMethods.gsGetDBValue(oInfo.oClientInfo, "PageName", "tdCMSDirectPage", "DatabaseName=" & DataTools.gsStr2Sql(oInfo.oClientInfo.oClientProperties.sCurrentDatabase) & " AND SiteID=" & lSiteID & " AND SiteGroupID=" & lSiteGroupID, "Hiddenlink", PublicEnums.wfEnumDataSources.wfSourceDBMaster))
            oLinks.bAppend("</H1>")
            oLinks.bAppend("</TD>")
            oLinks.bAppend("</TR>")
            oLinks.bAppend("<TR>")
            oLinks.bAppend("<TD>")
            For Each sKey In oInfo.colLinks
                sParts = StringFunctions.Split(sKey, "_")
                sInternetName = sParts(2)
                If Not String.IsNullOrEmpty(sInternetName) Then

                    If String.IsNullOrEmpty(oInfo.sPrefixSearchEngine) Then
                        ' Without a configured prefix, the SSL or plain web root is chosen by the
                        ' SSL state of the request.
                        If oInfo.bSSL Then
                            sLink = oInfo.sWebPageRootSSL & "/CMS/Page/" & sInternetName & ".html"
                        Else
                            sLink = oInfo.sWebPageRoot & "/CMS/Page/" & sInternetName & ".html"
                        End If
                    Else
                        sLink = oInfo.sPrefixSearchEngine & sInternetName & ".html"
                    End If
                    oFSLinks.bAppend("<A HREF = """ & sLink & """>" & vbCrLf)
                    oFSLinks.bAppend(sInternetName)
                    oFSLinks.bAppend("</A>" & vbCrLf)
                End If
            Next
            If oInfo.lGroupID = oInfo.lStartSiteGroup OrElse oInfo.lSiteID = oInfo.lStartSite Then
                orsPages = ASPCMSFunctions.grsGetUrlRewritingIndexes(oInfo.oClientInfo)
                While Not orsPages.EOF
                    ' The URL comes from the third column and the link text from the first column
                    ' of the index recordset.
                    oFSLinks.bAppend("<A HREF = """ & orsPages.Item(2).sValue & """>" & vbCrLf)
                    oFSLinks.bAppend(orsPages.Item(0).sValue)
                    oFSLinks.bAppend("</A>" & vbCrLf)
                    orsPages.MoveNext()
                End While
                orsPages.Close()
            End If
            oLinks.bAppend(oFSLinks.sString)
            oLinks.bAppend("</TD>")
            oLinks.bAppend("</TR>")
            oLinks.bAppend("</TABLE>")
        End If

        Return oLinks.sString
    End Function
    ''' <summary>
    ''' Absolute http/https sources are emitted as they are; relative ones get the web root
    ''' placeholder, which msReplaceGlobalInfo resolves later.
    ''' </summary>
    Private Function msGetScriptIncludes(ByVal oinfo As ASPCMSInfo) As String
        Dim stmp As String = ""
        Dim osb As New FastString
        For Each stmp In oinfo.mcolScriptInclude
            If StringFunctions.Left(stmp, 7) = "http://" Or StringFunctions.Left(stmp, 8) = "https://" Then
                osb.bAppend("<SCRIPT LANGUAGE=""JavaScript"" SRC=""" & stmp & """></SCRIPT>")
            Else
                osb.bAppend("<SCRIPT LANGUAGE=""JavaScript"" SRC=""" & oinfo.wfCacheWebPageRoot & stmp & """></SCRIPT>")
            End If
        Next
        Return osb.sString
    End Function
    ''' <summary>
    ''' Stylesheets are always treated as relative and prefixed with the web root placeholder.
    ''' </summary>
    Private Function msGetCSSLinks(ByVal oinfo As ASPCMSInfo) As String
        Dim stmp As String = ""
        Dim osb As New FastString
        For Each stmp In oinfo.mcolCSSLinkInclude
            osb.bAppend("<link REL=""stylesheet"" TYPE=""text/css"" HREF=""" & oinfo.wfCacheWebPageRoot & stmp & """/>")
        Next
        Return osb.sString
    End Function
    ''' <summary>
    ''' Returns True when the current site or group may not be viewed, otherwise False. A denied
    ''' site (right 5100) is remembered in LogInSiteID/LogInGroupID, cleared and marks NeedLogin -1.
    ''' A permitted site moves the group to the site's main group when one is set. The group check
    ''' (right 5200) then runs on the possibly changed group; a denied group overwrites the
    ''' remembered IDs with the current site, which is 0 when the site was also denied.
    ''' </summary>
    Private Function mbCheckSitePermission(ByRef oInfo As ASPCMSInfo) As Boolean
        With oInfo
            If Not .lSiteID = 0 Then
                If Not ASPCMSFunctions.gbCheckPermission(oInfo, .lSiteID, 5100, dorrador.BusinessTasks.CMS.CMSPermissions.Permission.wfEmumCMSRights.wfPermView) Then
                    'No Permission to see SiteID x
                    oInfo.oCMSInfos.Prop("LogInSiteID") = .lSiteID
                    oInfo.oCMSInfos.Prop("LogInGroupID") = .lGroupID
                    .lSiteID = 0
                    oInfo.oCMSInfos.Prop("NeedLogin") = -1
                    mbCheckSitePermission = True
                Else
                    Dim lMainSiteGroupID As Int32 = DataMethods.glGetDBValue(oInfo.oClientInfo, "MainSiteGroupID", "tdCMSSites", "SiteID=" & .lSiteID)
                    If lMainSiteGroupID <> 0 Then
                        .lGroupID = lMainSiteGroupID
                    End If
                    oInfo.oCMSInfos.Prop("NeedLogin") = 0
                End If
            End If

            If Not .lGroupID = 0 Then
                If Not ASPCMSFunctions.gbCheckPermission(oInfo, .lGroupID, 5200, dorrador.BusinessTasks.CMS.CMSPermissions.Permission.wfEmumCMSRights.wfPermView) Then
                    'No Permission to see GroupID x
                    oInfo.oCMSInfos.Prop("LogInSiteID") = .lSiteID
                    oInfo.oCMSInfos.Prop("LogInGroupID") = .lGroupID
                    .lGroupID = 0
                    oInfo.oCMSInfos.Prop("NeedLogin") = -1
                    mbCheckSitePermission = True
                Else
                    oInfo.oCMSInfos.Prop("NeedLogin") = 0
                End If
            End If
        End With
    End Function
    ''' <summary>
    ''' Applies the outcome of mbCheckSitePermission. On denial, NeedLogin is set and navigation
    ''' goes to the login site, or to the login group when no login site exists. Without denial but
    ''' with NeedLogin pending from an earlier request, the remembered target is checked again; when
    ''' that fails, the remembered IDs are restored, TEMPDeepLogin is set for this request only and
    ''' the login markers are removed. Returns False when neither site nor group is left and the
    ''' start page was chosen instead.
    ''' </summary>
    Private Function mbProcessPermission(ByRef oInfo As ASPCMSInfo, ByRef bNoPermission As Boolean, Optional ByVal lLoginSiteID As Integer = 0, Optional ByVal lLoginSiteGroupID As Integer = 0) As Boolean
        ' The login site is read from the properties only when neither argument was given; the
        ' login group is read whenever it is 0. Both lookups use the current CMSID.
        If lLoginSiteID = 0 And lLoginSiteGroupID = 0 Then
            lLoginSiteID = DataMethods.glGetDBValue(oInfo.oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName=" & DataTools.gsStr2Sql("LoginSiteID") & " AND CMSID=" & DataTools.gsStr2Sql(oInfo.sCMSID), 0)
        End If
        If lLoginSiteGroupID = 0 Then
            lLoginSiteGroupID = DataMethods.glGetDBValue(oInfo.oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName=" & DataTools.gsStr2Sql("LoginSiteGroupID") & " AND CMSID=" & DataTools.gsStr2Sql(oInfo.sCMSID), 0)
        End If
        If bNoPermission Then
            oInfo.oCMSInfos.Prop("NeedLogin") = -1
            If Not lLoginSiteID = 0 Then
                oInfo.lSiteID = lLoginSiteID
            Else
                oInfo.lGroupID = lLoginSiteGroupID
                oInfo.lSiteID = 0
            End If

        Else
            If (oInfo.oCMSInfos.lProp("NeedLogin") = -1) Then
                ' Without a remembered site, the remembered group is checked instead.
                If oInfo.oCMSInfos.lProp("LogInSiteID") <> 0 Then
                    If Not ASPCMSFunctions.gbCheckPermission(oInfo, oInfo.oCMSInfos.lProp("LogInSiteID", 0), 5100, dorrador.BusinessTasks.CMS.CMSPermissions.Permission.wfEmumCMSRights.wfPermView) Then
                        'No Permission to see SiteID x
                        bNoPermission = True
                    End If
                Else
                    If Not ASPCMSFunctions.gbCheckPermission(oInfo, oInfo.oCMSInfos.lProp("LogInGroupID", 0), 5200, dorrador.BusinessTasks.CMS.CMSPermissions.Permission.wfEmumCMSRights.wfPermView) Then
                        'No Permission to see GroupID x
                        bNoPermission = True
                    End If
                End If
                If bNoPermission Then
                    oInfo.lSiteID = oInfo.oCMSInfos.lProp("LogInSiteID", 0)
                    oInfo.lGroupID = oInfo.oCMSInfos.lProp("LogInGroupID", 0)
                    oInfo.oCMSInfos.Prop("TEMPDeepLogin") = -1
                    oInfo.oCMSInfos.gbRemoveProperty("NeedLogin")
                    oInfo.oCMSInfos.gbRemoveProperty("LogInSiteID")
                    oInfo.oCMSInfos.gbRemoveProperty("LogInGroupID")
                End If
            End If
        End If

        ' A site without a group gets its main group, so group-dependent content and redirects
        ' have a value.
        If oInfo.lGroupID = 0 And oInfo.lSiteID <> 0 Then
            'GruppenID muss erzeugt werden.
            oInfo.lGroupID = DataMethods.glGetDBValue(oInfo.oClientInfo, "MainSiteGroupID", "tdCMSSites", "SiteID=" & oInfo.lSiteID)
        End If
        ' Last fallback: the start site, or the start group when no start site is configured, and
        ' False tells the caller that this happened.
        If oInfo.lSiteID = 0 And oInfo.lGroupID = 0 Then
            'No Startinformationen
            oInfo.oClientInfo.LogSysEvent("Seite kann nicht initialisiert werden! (oInfo.lSiteID=0, oInfo.lGroupID=0); Umleitung Portalstartseite")
            If Not oInfo.lStartSite = 0 Then
                oInfo.lSiteID = oInfo.lStartSite
            Else
                oInfo.lGroupID = oInfo.lStartSiteGroup
            End If
            Return False
        Else
            Return True
        End If


    End Function
    ''' <summary>
    ''' Decrypts the Status query payload and loads it into the status store. The decrypted text has
    ''' four ";"-separated sections, each split by "$!$" into parallel lists: status IDs, values,
    ''' site type field IDs and site type IDs. Each status is set. When a field ID is nonzero,
    ''' "cmd&lt;InternalName&gt;" with value -1 and "FormSiteTypeClass&lt;SiteTypeClassID&gt;" with
    ''' the site type ID are added to colFormParameter, so mbRunAction treats the link like a posted
    ''' button.
    ''' </summary>
    Public Sub mStatusLoad(ByVal oInfo As ASPCMSInfo, ByVal sStatus As String)
        Dim oParam As ASPCMSParameter
        Dim aStatus() As String = Nothing
        Dim aStatusParts() As String = Nothing
        Dim aDatatype() As String = Nothing
        Dim aClasses() As String = Nothing
        Dim aSiteTypes() As String = Nothing
        ' One-element arrays stand in for any section that the parsing below does not reach.
        ReDim aStatusParts(0)
        ReDim aDatatype(0)
        ReDim aClasses(0)
        ReDim aSiteTypes(0)
        ' The payload is wrapped in wfXML before decryption; an empty result means there is no
        ' status to load.
        sStatus = "<wfXML>" & sStatus & "</wfXML>"
        Dim sHelper As String = XmlFunctions.gsXMLDecrypt(sStatus, "Statuskodierung")
        If sHelper = "" Then
            Exit Sub
        Else
            Try
                aStatusParts = StringFunctions.Split(StringFunctions.Split(sHelper, ";")(0), "$!$")
                aDatatype = StringFunctions.Split(StringFunctions.Split(sHelper, ";")(1), "$!$")
                aClasses = StringFunctions.Split(StringFunctions.Split(sHelper, ";")(2), "$!$")
                aSiteTypes = StringFunctions.Split(StringFunctions.Split(sHelper, ";")(3), "$!$")
            Catch ex As Exception

            End Try
            If aStatusParts.Length = 0 Then
                Exit Sub
            End If
            For i = 0 To aStatusParts.Length - 1
                aStatus = {aStatusParts(i), aDatatype(i), String.Empty, String.Empty}
                ' Shorter class or site type lists leave the missing entries empty: with two
                ' statuses and one class, the second status gets no class and creates no button.
                If aClasses.Length - 1 >= i Then aStatus(2) = aClasses(i)
                If aSiteTypes.Length - 1 >= i Then aStatus(3) = aSiteTypes(i)
                ASPCMSFunctions.gbStatusSetValue(oInfo, DataTypeFunctions.glCInt(aStatus(0)), DataTypeFunctions.gsCStr(aStatus(1)))
                ASPCMSFunctions.gStatusLinkClear(oInfo)

                Try
                    Dim orsValue As Data.Recordset
                    Dim aClassID As Int32 = DataTypeFunctions.glCInt(aStatus(2))
                    ' Without a field ID only the status value is set; no synthetic button is
                    ' added.
                    If aClassID = 0 Then GoTo NextForm

                    Dim aSiteTypeID As Int32 = DataTypeFunctions.glCInt(aStatus(3))
                    orsValue = DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "*", "tdCMSSiteTypeFields", "SiteTypeFieldID=" & aClassID)
                    oParam = New ASPCMSParameter
                    oParam.sKey = "cmd" & orsValue("InternalName").sValue
                    oParam.sValue = "-1"
                    oInfo.colFormParameter.Add(oParam, oParam.sKey)

                    oParam = New ASPCMSParameter
                    oParam.sKey = "FormSiteTypeClass" & orsValue("SiteTypeClassID").lValue
                    oParam.sValue = CStr(aSiteTypeID)
                    oInfo.colFormParameter.Add(oParam, oParam.sKey)
                Catch ex As Exception

                End Try

NextForm:
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Decrypts the TreeMode payload and passes its first two ";"-separated parts to
    ''' gbStatusSetTreeValue.
    ''' </summary>
    Public Sub mTreeLoad(ByVal oInfo As ASPCMSInfo, ByVal sStatus As String)
        Dim aStatus() As String
        sStatus = "<wfXML>" & sStatus & "</wfXML>"
        Dim sHelper As String = XmlFunctions.gsXMLDecrypt(sStatus, "Statuskodierung")
        If String.IsNullOrEmpty(sHelper) Then
            Exit Sub
        Else
            aStatus = StringFunctions.Split(sHelper, ";")
            ASPCMSFunctions.gbStatusSetTreeValue(oInfo, aStatus(0), aStatus(1))
        End If
    End Sub

    ''' <summary>
    ''' Finds the deepest redirecting ancestor group of the current group that has a RedirectDB
    ''' value, returns it and sets its RedirectDBSiteGroupID through the ByRef argument. Returns an
    ''' empty string and leaves the argument unchanged when none matches.
    ''' </summary>
    Public Function gsGetRedirectDB(ByVal oInfo As ASPCMSInfo, ByRef lRedirectDBSiteGroupID As Integer) As String
        Dim orsRedirect As Data.Recordset
        Dim sClause As String

        sClause = "RedirectDB <> ''  and RedirectDB is not null"
        sClause = DataTools.gsClauseAnd(sClause, gsGetTreeClause(oInfo, oInfo.lGroupID))

        orsRedirect = DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "RedirectDB,RedirectDBSiteGroupID", "tdCMSSitegroups", sClause, , "sitegrouptree desc")
        If orsRedirect.EOF Then
            Return ""
        Else
            lRedirectDBSiteGroupID = orsRedirect.Item("RedirectDBSiteGroupID").lValue
            Return orsRedirect.Item("RedirectDB").sValue
        End If
    End Function
    ''' <summary>
    ''' Same ancestor search for a RedirectURL value; returns an empty string when none is found.
    ''' </summary>
    Public Function gsGetRedirectURL(ByVal oInfo As ASPCMSInfo) As String
        Dim orsRedirect As Data.Recordset
        Dim sClause As String

        sClause = "RedirectURL <> ''  and RedirectURL is not null"
        sClause = DataTools.gsClauseAnd(sClause, gsGetTreeClause(oInfo, oInfo.lGroupID))

        orsRedirect = DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "RedirectURL", "tdCMSSitegroups", sClause, , "sitegrouptree desc")
        If orsRedirect.EOF Then
            Return ""
        Else
            Return orsRedirect.Item("RedirectURL").sValue
        End If
    End Function

    ''' <summary>
    ''' Same ancestor search for a nonzero RedirectSiteGroupID; returns 0 when none is found.
    ''' </summary>
    Private Function mlGetRedirectGroup(ByVal oInfo As ASPCMSInfo) As Integer
        Dim orsRedirect As Data.Recordset
        Dim sClause As String


        sClause = "RedirectSiteGroupID <> 0"
        sClause = DataTools.gsClauseAnd(sClause, gsGetTreeClause(oInfo, oInfo.lGroupID))

        ' Sorting the tree paths in descending order puts longer paths before their prefixes, so
        ' the deepest matching ancestor comes first.
        orsRedirect = DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "RedirectSiteGroupID", "tdCMSSitegroups", sClause, , "sitegrouptree desc")
        If orsRedirect.EOF Then
            Return 0
        Else
            Return orsRedirect.Item("RedirectSiteGroupID").lValue
        End If
    End Function
    ''' <summary>
    ''' Builds the WHERE clause for the redirect lookups: UseRedirect=-1 and a SiteGroupTree equal
    ''' to one of the path prefixes of the given group. For a tree value "1.4.9." the split gives
    ''' "1","4","9","" and the loop builds "1.", "1.4." and "1.4.9.". When no prefix is built, the
    ''' clause falls back to the group's own ID. Group 0 gives an empty clause.
    ''' </summary>
    Public Shared Function gsGetTreeClause(ByVal oInfo As ASPCMSInfo, ByVal lGroupID As Integer) As String
        Dim aTreePath() As String
        Dim i As Integer
        Dim sClause As String
        Dim sHelpClause As String
        Dim sPath As String
        Dim sSiteGroupTree As String

        If lGroupID = 0 Then
            Return ""
        End If

        sSiteGroupTree = DataMethods.gsGetDBValue(oInfo.oClientInfo, "SiteGroupTree", "tdCMSSiteGroups ", "SiteGroupID=" & lGroupID)
        aTreePath = StringFunctions.Split(sSiteGroupTree, ".")
        sHelpClause = ""

        sPath = ""
        ' The loop stops one element before the last, so only prefixes ending in a dot are
        ' produced.
        For i = 0 To UBound(aTreePath) - 1
            sPath = sPath & aTreePath(i) & "."
            If Not String.IsNullOrEmpty(sHelpClause) Then
                sHelpClause = sHelpClause & " or "
            End If
            sHelpClause = sHelpClause & " sitegrouptree = " & DataTools.gsStr2Sql(sPath)
        Next i
        sClause = "UseRedirect=-1"
        If Not (sHelpClause = "") Then
            sClause = DataTools.gsClauseAnd(sClause, "(" & sHelpClause & ")")
        Else
            sClause = DataTools.gsClauseAnd(sClause, "SiteGroupID=" & lGroupID)
        End If
        Return sClause
    End Function

    ''' <summary>
    ''' Fills statuses that have a DefaultValue but no Status_&lt;id&gt; property yet, resolving
    ''' placeholders through the site. It also copies each status Formular into
    ''' StatusFormular_&lt;id&gt; when that property is missing, so existing values are never
    ''' overwritten. Always returns True.
    ''' </summary>
    Private Function mbSetDefaultStatus(ByVal oInfo As ASPCMSInfo) As Boolean
        Dim orsDefault As Data.Recordset
        Dim sValue As String
        orsDefault = DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "StatusID,DefaultValue", "tdCMSStatus", "not defaultvalue is null")
        While Not orsDefault.EOF
            If Not oInfo.oCMSInfos.bPropExists("Status_" & orsDefault("StatusID").sValue) Then
                sValue = oInfo.oSite.sReplaceCMSInfo(oInfo, orsDefault("DefaultValue").sValue)
                ASPCMSFunctions.gbStatusSetValue(oInfo, orsDefault("StatusID").lValue, sValue)
            End If
            orsDefault.MoveNext()
        End While
        orsDefault.Close()

        orsDefault = DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "StatusID,DefaultValue,Formular", "tdCMSStatus", "not Formular is null")
        While Not orsDefault.EOF
            If Not oInfo.oCMSInfos.bPropExists("StatusFormular_" & orsDefault("StatusID").sValue) Then
                oInfo.oCMSInfos.Prop("StatusFormular_" & orsDefault("StatusID").sValue) = orsDefault("Formular").sValue
            End If
            orsDefault.MoveNext()
        End While
        orsDefault.Close()

        Return True
    End Function
#End Region
#Region " Global Objects "

    ''' <summary>
    ''' Creates the empty add-in collection that mbRunAction fills and replays.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mcolActions = New Collection
    End Sub

    ''' <summary>
    ''' Every instance starts with an empty action collection.
    ''' </summary>
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

#End Region
End Class
