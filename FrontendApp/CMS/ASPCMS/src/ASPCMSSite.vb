' Builds the finished HTML of a CMS site or site group. sGetSite resolves the group, status
' defaults, layout and format, and gets the design template from oInfo.oDesign. It then runs
' placeholder passes in a fixed order: $DirectContent:/$Content:, then $CMSInfo:, $CMSSpacer: and
' $CMSLink2:/$CMSLink:, and finally swaps the site, group and root cache markers. Each pass scans
' its unmodified input for '$'-delimited tokens and replaces them in a separate result string.
' Content IDs come from mlGetContentID, which tries site, then group, then the group tree, and
' caches current-context hits on the instance. The counter mlCall is shared by the menu, list,
' content and direct-content passes, which throw once more than 100 of them are active.
Option Strict On
Option Explicit On

Imports System.Web
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Main.Entities
Imports dorrador.Sys.Main.GeneralProperties
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.CMS.CMSAddIn

Public Class ASPCMSSite
    Private mcolDesigns As New Collection
    ''' <summary>
    ''' Cache of "ActionClass;BusinessTaskFullName" strings keyed "ID" plus the site type ID, filled
    ''' only by sCacheActionClass. Empty results are stored as well, so a site type without a
    ''' matching row is queried once per instance.
    ''' </summary>
    Private mcolCacheShowClass As New Collection
    ''' <summary>
    ''' Cache of resolved content IDs keyed "ID_&lt;type&gt;_&lt;current site&gt;_&lt;current
    ''' group&gt;_&lt;group tree&gt;". Only lookups made without an explicit site or group, and with
    ''' a non-zero result, are stored here.
    ''' </summary>
    Private mcolCacheContentID As New Collection

    ''' <summary>
    ''' Number of replacement passes currently running on this instance. sReplaceMenu, sReplaceList,
    ''' sReplaceContent and msReplaceDirectContent add one on entry and subtract one on normal exit.
    ''' </summary>
    Private mlCall As Integer

    ''' <summary>
    ''' Gibt die konkrete Ausgabe einer Seite zurück
    ''' </summary>
    ''' <param name="oInfo">Infoobjekt</param>
    ''' <param name="lSiteID">ID oder Struktur der Seite/Gruppe</param>
    ''' <returns>HTML-Code als String</returns>
    Public Function sGetSite(oInfo As ASPCMSInfo, lSiteID As Integer) As String
        Dim sReturn As String

        Try
            ' A non-empty result from the desktop check is returned as the whole page, so no
            ' design or replacement work runs for it.
            sReturn = msCheckDesktop(oInfo)
            If Not String.IsNullOrEmpty(sReturn) Then
                Return sReturn
            End If
            ' With a site given but no group, the group is taken from the site's MainSiteGroupID.
            ' Failing that, it comes from tdCMSSiteGroupSites, but only when the site belongs to
            ' exactly one group. With zero or several memberships, lGroupID stays 0 and
            ' mInitGroupStatus then does nothing.
            If Not (oInfo.lSiteID = 0) Then
                If oInfo.lGroupID = 0 Then
                    oInfo.lGroupID = glGetDBValue(oInfo.oClientInfo, "MainSiteGroupID", "tdCMSSites", "SiteID=" & oInfo.lSiteID, 0, PublicEnums.wfEnumDataSources.wfSourceRooted)
                    If oInfo.lGroupID = 0 Then
                        If glGetDBCount(oInfo.oClientInfo, "tdCMSSiteGroupSites", "SiteID=" & oInfo.lSiteID, "*", PublicEnums.wfEnumDataSources.wfSourceRooted) = 1 Then
                            oInfo.lGroupID = glGetDBValue(oInfo.oClientInfo, "SiteGroupID", "tdCMSSiteGroupSites", "SiteID=" & oInfo.lSiteID, 0, PublicEnums.wfEnumDataSources.wfSourceRooted)
                        End If
                    End If
                End If
                'Bestimmen ob Navigationselement
                mInitGroupStatus(oInfo)
            Else
                mInitGroupStatus(oInfo)
            End If

            ' The current IDs are set before the design lookup and body-script setup, with the
            ' site taken from the lSiteID argument.
            oInfo.lCurrentGroupID = oInfo.lGroupID
            oInfo.lCurrentSiteID = lSiteID
            Dim lLayoutID As Integer
            Dim lFormatID As Integer
            ' Both values start at 0 and are filled by reference. Either one stays 0 if neither
            ' the site or group nor any ancestor group defines it.
            mGetDesignID(oInfo, lLayoutID, lFormatID)
            oInfo.lCurrentLayoutID = lLayoutID
            'Initialisierung der Seitenmodule der Seite
            mbSetBodyScript(oInfo)
            ' The format is stored only after mbSetBodyScript has run, so oInfo.lCurrentFormatID
            ' still holds its earlier value during that call.
            oInfo.lCurrentFormatID = lFormatID
            'Setzen der globalen variablen der Seite/Gruppe
            oInfo.lCurrentGroupID = oInfo.lGroupID
            ' From here the current IDs mirror oInfo.lGroupID and oInfo.lSiteID. mlGetContentID
            ' keys its cache on these, and sReplaceCMSLink uses them as its defaults.
            oInfo.lCurrentSiteID = oInfo.lSiteID
            ' The order of the passes below matters. Each pass sees only the text produced before
            ' it, so menu or content output can still carry $CMSInfo:, $CMSSpacer: or $CMSLink:
            ' tokens for the later passes. Tokens emitted by a later pass are not processed by an
            ' earlier one.
            sReturn = oInfo.oDesign.sGetDesign(oInfo, lLayoutID, lFormatID)
            'Ersetzung des Menüs
            sReturn = sReplaceMenu(oInfo, sReturn)
            'Ersetzen der Content-Elemente
            sReturn = sReplaceContent(oInfo, sReturn)
            'Ersetzen der Standardinfo-Infos der Menüs und des Contents
            sReturn = sReplaceCMSInfo(oInfo, sReturn)
            sReturn = sReplaceCMSSpacer(oInfo, sReturn)
            'Ersetzung der Linkinfos
            sReturn = sReplaceCMSLink(oInfo, sReturn)
            'SiteID ersetzen
            sReturn = Replace(sReturn, oInfo.wfCacheCurrentSiteID, oInfo.lSiteID, True)
            sReturn = Replace(sReturn, oInfo.wfCacheCurrentSiteGroupID, oInfo.lGroupID, True)
            sReturn = Replace(sReturn, oInfo.wfCacheRoot, oInfo.sWebPageRoot, True)

            Return sReturn
        Catch ex As Exception
            ' Every failure in the pipeline surfaces as a wfAppException. Only the original
            ' message text is kept, after a fixed prefix.
            Throw New dorrador.Sys.Tools.wfAppException("Fehler beim Bestimmen der Seite:" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Ersetzt zulässige Menüobjekte durch die Menüausgabe aus ASPCMSMenu
    ''' </summary>
    ''' <param name="oInfo">Infoobjekt</param>
    ''' <param name="sHTML">HTML-Code als Übergabe für Ersetzung des Menüs</param>
    ''' <returns>HTMLCode</returns>
    Public Function sReplaceMenu(oInfo As ASPCMSInfo, sHTML As String) As String
        Dim sReturn As String
        Dim lContentID As Integer
        Dim lContentTypeID As Integer
        Dim Pos As Integer
        Dim lStartIndex As Integer
        Dim bExit As Boolean
        Dim sMenu As String
        Dim sMeldung As String
        Dim sTypeDesc As String

        sReturn = sHTML

        ' The counter is checked before any work, so a chain of nested menu rendering that
        ' re-enters this method stops at call 101.
        mlCall += 1
        If mlCall > 100 Then
            ' The current HTML is written to the system log before the exception, so the text that
            ' caused the deep nesting can be inspected.
            oInfo.oClientInfo.LogSysEvent(
                "Rekursion zu tief (Call: " & gsCStr(mlCall) & "), Prozess wird beendet!" &
                vbCrLf &
                "HTML: " & sReturn)
            Throw New System.Exception("Rekursion festgestellt")
        End If

        lStartIndex = 1
        ' The search runs over the unchanged sHTML while replacements go into sReturn. Menu output
        ' is therefore never scanned again by this loop.
        Do Until bExit
            Pos = InStr(lStartIndex, sHTML, "$Menu:", True)
            If Pos > 0 Then
                ' lStartIndex moves to the closing '$', and the next search starts there. For
                ' "$Menu:12$" at position 5, the ID starts at 5+6=11, the closing '$' is at 13,
                ' and the length is 13-5-6=2, giving "12".
                lStartIndex = InStr(Pos + 1, sHTML, "$", True)
                lContentTypeID = glCInt(Mid(sHTML, Pos + Len("$Menu:"), lStartIndex - Pos - Len("$Menu:")))
                ' Uses the current-context lookup, so a menu resolves from the current site first
                ' and then from the nearest group in the tree.
                lContentID = mlGetContentID(oInfo, lContentTypeID)
                If (lContentID <> 0) Then
                    sMenu = oInfo.oMenu.sGetMenu(oInfo, lContentTypeID, lContentID)
                    ' Replaces every occurrence of this exact token at once. Later matches of the
                    ' same token in sHTML resolve again but find nothing left to replace in
                    ' sReturn.
                    sReturn = Replace(sReturn, "$Menu:" & lContentTypeID & "$", sMenu, True)
                Else
                    ' No content is assigned. The type description is looked up, with the numeric
                    ' ID as its default when the type row is missing.
                    sTypeDesc =
                        gsGetDBValue(oInfo.oClientInfo, "ContentTypeDesc", "tdCMSContentTypes",
                                     "ContentTypeID=" & lContentTypeID, CStr(lContentTypeID), PublicEnums.wfEnumDataSources.wfSourceRooted)
                    sMeldung = "Menü - Inhaltstyp: [$1$] wurde nicht zugeordnet (ID:$2$)"
                    ' The template is translated while it still holds $1$ and $2$, so the
                    ' placeholders are filled only after translation.
                    sMeldung = gsTranslateUserLanguage(oInfo.oClientInfo, sMeldung, oInfo.sLanguage)
                    sMeldung = Replace(sMeldung, "$1$", sTypeDesc, True)
                    sMeldung = Replace(sMeldung, "$2$", lContentTypeID, True)
                    sReturn = Replace(sReturn, "$Menu:" & lContentTypeID & "$", sMeldung, True)
                End If
            Else
                bExit = True
            End If
        Loop
        mlCall -= 1

        Return sReturn
    End Function

    ''' <summary>
    ''' Ersetzung der ContentElemente
    ''' </summary>
    ''' <param name="oInfo">Infoobjekt</param>
    ''' <param name="sHTML">Zu verarbeitenden HTML-Code</param>
    ''' <returns>HTML-Code mit ersetzten Contentelementen</returns>
    Public Overloads Function sReplaceContent(oInfo As ASPCMSInfo, sHTML As String) As String
        ' Zero site and group IDs select the current page context in mlGetContentID, including its
        ' cache.
        Return sReplaceContent(oInfo, sHTML, 0, 0)
    End Function

    ''' <summary>
    ''' Ersetzung der ContentElemente
    ''' </summary>
    ''' <param name="oInfo">Infoobjekt</param>
    ''' <param name="sHTML">Zu verarbeitenden HTML-Code</param>
    ''' <returns>HTML-Code mit ersetzten Contentelementen</returns>
    Public Overloads Function sReplaceContent(oInfo As ASPCMSInfo, sHTML As String, _
          lSiteID As Integer, lGroupID As Integer) As String
        Dim sReturn As String
        Dim lContentID As Integer
        Dim lContentTypeID As Integer
        Dim Pos As Integer
        Dim lStartIndex As Integer
        Dim bExit As Boolean
        Dim sContent As String
        Dim rs As FastRecordset
        Dim sTypName As String
        Dim sMeldung As String

        ' Direct contents are resolved first. The loop below still scans the original sHTML, so
        ' $Content: tokens that appear only in direct-content output are not picked up here.
        sReturn = msReplaceDirectContent(oInfo, sHTML)

        mlCall += 1
        If mlCall > 100 Then
            Throw New System.Exception("Rekursion festgestellt")
        End If

        lStartIndex = 1
        Do Until bExit
            Pos = InStr(lStartIndex, sHTML, "$Content:", True)
            If Pos > 0 Then
                lStartIndex = InStr(Pos + 1, sHTML, "$", True)
                ' A "$Content:" with no closing '$' ends the scan. Tokens already replaced stay
                ' replaced.
                If lStartIndex = 0 Then
                    bExit = True
                Else
                    lContentTypeID = glCInt(Mid(sHTML, Pos + Len("$Content:"), lStartIndex - Pos - Len("$")))
                    ' A type ID of 0 is skipped without any replacement, and scanning continues
                    ' from the closing '$'.
                    If Not (lContentTypeID = 0) Then
                        ' With an explicit site or group, the lookup uses that context and marks
                        ' the content as not cacheable through oCMSInfos. This method never resets
                        ' the flag, so msReplaceDirectContent and later calls for the same content
                        ' ID see it too.
                        If Not (lSiteID = 0) Or Not (lGroupID = 0) Then
                            lContentID = mlGetContentID(oInfo, lContentTypeID, lSiteID, lGroupID)
                            oInfo.oCMSInfos.Prop("TEMPNoCache" & lContentID) = -1
                        Else
                            lContentID = mlGetContentID(oInfo, lContentTypeID)
                        End If
                        If (lContentID <> 0) Then
                            sContent = oInfo.oContent.sGetContent(oInfo, lContentID, lContentTypeID)
                            ' Without the no-cache flag, every copy of the token gets the same
                            ' output. With the flag, only the first copy is replaced, and each
                            ' later copy is rendered again on a later loop turn.
                            If oInfo.oCMSInfos.lProp("TEMPNoCache" & lContentID, 0) = 0 Then
                                sReturn = Replace(sReturn, "$Content:" & lContentTypeID & "$", sContent, True)
                            Else
                                sReturn = ReplaceFirst(sReturn, "$Content:" & lContentTypeID & "$", sContent, True)
                            End If
                        Else
                            ' No content is assigned. Types whose ContentTypeClassID is 9 vanish
                            ' silently, other known types show a translated notice, and unknown
                            ' type IDs are removed and logged.
                            rs = gfrsGetFastRecordset(oInfo.oClientInfo, "ContentTypeDesc,ContentTypeClassID", "tdCMSContentTypes", "ContentTypeID=" & lContentTypeID, "", "", PublicEnums.wfEnumDataSources.wfSourceRooted)
                            If Not rs.EOF Then
                                sTypName = rs(0).sValue
                                If rs(1).lValue <> 9 Then
                                    sMeldung = "Inhaltstyp: [$1$] wurde nicht zugeordnet (ID:$2$)"
                                    sMeldung = gsTranslateUserLanguage(oInfo.oClientInfo, sMeldung, oInfo.sLanguage)
                                    sMeldung = Replace(sMeldung, "$1$", sTypName, True)
                                    sMeldung = Replace(sMeldung, "$2$", lContentTypeID, True)
                                    sReturn = Replace(sReturn, "$Content:" & lContentTypeID & "$", sMeldung, True)
                                Else
                                    sReturn = Replace(sReturn, "$Content:" & lContentTypeID & "$", "", True)
                                End If
                            Else
                                sReturn = Replace(sReturn, "$Content:" & lContentTypeID & "$", "", True)
                                oInfo.oClientInfo.LogSysEvent("Inhaltstyp: [ ??? Unbekannt ??? ] wurde nicht zugeordnet (ID:" & lContentTypeID & ")")
                            End If
                            rs.Close()
                        End If
                        ' Moves past the closing '$' so the next search begins after this token.
                        ' This step is reached only for non-zero type IDs.
                        lStartIndex += 1
                    End If
                End If
            Else
                bExit = True
            End If
        Loop
        mlCall -= 1

        Return sReturn
    End Function

    ''' <summary>
    ''' Ersetzt $CMSInfo:$-Aufrufe durch die Infos
    ''' </summary>
    ''' <param name="oInfo">Infoobjekt</param>
    ''' <param name="sHTML">HTML-Code als Übergabe für Ersetzung der Infos</param>
    ''' <returns>HTMLCode</returns>
    Public Function sReplaceCMSInfo(oInfo As ASPCMSInfo, sHTML As String) As String
        Dim sReturn As String
        Dim Pos As Integer
        Dim lStartIndex As Integer
        Dim bExit As Boolean
        Dim sValue As String

        sReturn = sHTML

        lStartIndex = 1
        Do Until bExit
            ' Token layout is name;entityDescID;default;convert;function;advVal. Any trailing
            ' fields may be left out.
            Pos = InStr(lStartIndex, sHTML, "$CMSInfo:", True)
            If Pos > 0 Then
                lStartIndex = InStr(Pos + 1, sHTML, "$", True)
                Dim sAttrib As String = Mid(sHTML, Pos + Len("$CMSInfo:"), lStartIndex - Pos - Len("$CMSInfo:"))
                Dim sSplit() As String = Split(sAttrib, ";")
                Dim sName As String = ""
                Dim sEntityDescID As String = ""
                Dim sDefaultValue As String = ""
                Dim lConvert As Integer = -1
                Dim sFunction As String = ""
                Dim sAdvVal As String = ""

                ' Missing fields raise an index error that is swallowed. Every field after the
                ' first missing one keeps its default, so lConvert stays -1 unless a fourth field
                ' exists.
                Try
                    sName = sSplit(0)
                    sEntityDescID = sSplit(1)
                    sDefaultValue = sSplit(2)
                    lConvert = glCInt(sSplit(3))
                    sFunction = sSplit(4)
                    sAdvVal = sSplit(5)
                Catch
                End Try

                ' The value comes from the CMS info properties by name. With an entity description
                ' ID, it is mapped through gsGetEntityDesc, and the default is used when the
                ' result is empty.
                sValue = oInfo.oCMSInfos.sProp(sName, "")
                If Not String.IsNullOrEmpty(sEntityDescID) Then
                    sValue = gsGetEntityDesc(oInfo.oClientInfo, sEntityDescID, sValue, 2)
                End If
                If String.IsNullOrEmpty(sValue) Then
                    sValue = sDefaultValue
                End If

                ' Convert code 2 translates into the user language and 3 uses gsTranslate. Any
                ' other code, including the -1 default, leaves the value unchanged.
                Select Case lConvert
                    Case 2
                        sValue = gsTranslateUserLanguage(oInfo.oClientInfo, sValue, oInfo.sLanguage)
                    Case 3
                        sValue = gsTranslate(oInfo.oClientInfo, sValue, oInfo.sLanguage)
                    Case Else
                End Select
                Dim dt As DateTime
                ' The date functions treat advVal as the name of another info property that holds
                ' a day offset. The date comes from the value, or today when it cannot be read as
                ' a date. For example, the 30th of a 31-day month with an offset of 3 lands in the
                ' next month, and that month's day count is returned.
                Select Case sFunction
                    Case "DaysInMonth"
                        sAdvVal = oInfo.oCMSInfos.sProp(sAdvVal, "")
                        dt = gdtCDate(sValue)
                        If dt = Date.MinValue Then
                            dt = Date.Today
                        End If
                        dt = dt.AddDays(glCInt(sAdvVal))
                        sValue = gsCStr(Date.DaysInMonth(dt.Year, dt.Month))
                    Case "DaysInPrevMonth"
                        sAdvVal = oInfo.oCMSInfos.sProp(sAdvVal, "")
                        dt = gdtCDate(sValue)
                        If dt = Date.MinValue Then
                            dt = Date.Today
                        End If
                        dt = dt.AddDays(glCInt(sAdvVal))
                        ' After the offset, the date is moved back one month, so the day count of
                        ' the month before the shifted date is returned.
                        dt = dt.AddMonths(-1)
                        sValue = gsCStr(Date.DaysInMonth(dt.Year, dt.Month))
                    Case Else
                End Select
                ' The exact original token text is replaced, so every identical $CMSInfo: token
                ' takes this value. Tokens that differ only in a field are resolved separately.
                sReturn = Replace(sReturn, "$CMSInfo:" & sAttrib & "$", sValue, True)
            Else
                bExit = True
            End If
        Loop

        Return sReturn
    End Function

    ''' <summary>
    ''' Ersetzt $CMSSpacer:width;height$-Aufrufe durch die Spacer Tags
    ''' </summary>
    ''' <param name="oInfo">Infoobjekt</param>
    ''' <param name="sHTML">HTML-Code als Übergabe für Ersetzung der Infos</param>
    ''' <returns>HTMLCode</returns>
    Public Function sReplaceCMSSpacer(oInfo As ASPCMSInfo, sHTML As String) As String
        Dim sReturn As String
        Dim Pos As Integer
        Dim lStartIndex As Integer
        Dim bExit As Boolean
        Dim sValue As String

        sReturn = sHTML

        lStartIndex = 1
        Do Until bExit
            ' Token layout is width;height. A missing part keeps the value 1, so "$CMSSpacer:10$"
            ' becomes a 10 by 1 image.
            Pos = InStr(lStartIndex, sHTML, "$CMSSpacer:", True)
            If Pos > 0 Then
                lStartIndex = InStr(Pos + 1, sHTML, "$", True)
                Dim lWidth As Integer = 1
                Dim lHeight As Integer = 1
                Dim sAttrib As String = Mid(sHTML, Pos + Len("$CMSSpacer:"), lStartIndex - Pos - Len("$CMSSpacer:"))
                Dim sSplit() As String = Split(sAttrib, ";")

                Try
                    lWidth = glCInt(sSplit(0))
                    lHeight = glCInt(sSplit(1))
                Catch
                End Try

                ' The image path is relative, so it resolves against the URL of the page being
                ' rendered.
                sValue = "<img src=""spacer.gif"" width=""" & lWidth & """ height=""" & lHeight & """ >"
                sReturn = Replace(sReturn, "$CMSSpacer:" & sAttrib & "$", sValue, True)
            Else
                bExit = True
            End If
        Loop

        Return sReturn
    End Function

    ''' <summary>
    ''' Ersetzt $CMSLink:LinkID:Optional Desc;GroupID;SiteID;FormatID;MouseOverFormat;MouseOutFormat$-Aufrufe durch die Link Tags
    ''' </summary>
    ''' <param name="oInfo">Infoobjekt</param>
    ''' <param name="sHTML">HTML-Code als Übergabe für Ersetzung der Infos</param>
    ''' <returns>HTMLCode</returns>
    Public Function sReplaceCMSLink(oInfo As ASPCMSInfo, sHTML As String) As String
        Dim sReturn As String

        ' The $CMSLink2: pass runs first. Its token ends at the literal "$CMSLink2$", so its inner
        ' text may contain single '$' signs from other tokens. Any $CMSLink: tokens in its output
        ' are then resolved by the second pass.
        sReturn = sReplaceCMSLink(oInfo, sHTML, True)
        sReturn = sReplaceCMSLink(oInfo, sReturn, False)

        Return sReturn
    End Function

    ''' <summary>
    ''' Ersetzt $CMSLink:LinkID:Optional Desc;GroupID;SiteID;FormatID;MouseOverFormat;MouseOutFormat$-Aufrufe durch die Link Tags
    ''' </summary>
    ''' <param name="oInfo">Infoobjekt</param>
    ''' <param name="sHTML">HTML-Code als Übergabe für Ersetzung der Infos</param>
    ''' <returns>HTMLCode</returns>
    Public Function sReplaceCMSLink(oInfo As ASPCMSInfo, sHTML As String, bAdvanced As Boolean) As String
        Dim sReturn As String
        Dim Pos As Integer
        Dim lStartIndex As Integer
        Dim bExit As Boolean
        Dim sSplit() As String
        Dim lGroupID As Integer
        Dim lSiteID As Integer
        Dim lFormatID As Integer
        Dim sMouseOverFormat As String
        Dim sMouseOutFormat As String
        Dim ContentLink As String
        Dim sInnerValue As String
        Dim sOrgValue As String
        Dim sOptionalDesc As String
        Dim sStatusValue As String
        Dim sTrackValue As String
        Dim bJava As Boolean
        Dim sSearch As String
        Dim sEnd As String

        sStatusValue = String.Empty
        sTrackValue = ""
        sMouseOverFormat = String.Empty
        sMouseOutFormat = String.Empty
        bJava = False

        sReturn = sHTML
        ' The advanced form has its own end marker because its inner text can itself contain
        ' '$'-delimited tokens. The simple form ends at the next '$'.
        If bAdvanced Then
            sSearch = "$CMSLink2:"
            sEnd = "$CMSLink2$"
        Else
            sSearch = "$CMSLink:"
            sEnd = "$"
        End If

        lStartIndex = 1
        Do Until bExit
            Pos = InStr(lStartIndex, sHTML, sSearch, True)
            If Pos > 0 Then
                lStartIndex = InStr(Pos + 1, sHTML, sEnd, True)
                ' A start marker without an end marker stops the pass and returns what has been
                ' replaced so far. Later tokens are left untouched.
                If lStartIndex = 0 Then
                    Return sReturn
                End If
                ' Every field is reset for each token, so values parsed from an earlier link do
                ' not carry over. Group and site start from the page's own IDs.
                lGroupID = glCInt(oInfo.lGroupID)
                lSiteID = glCInt(oInfo.lSiteID)
                lFormatID = 0
                sOptionalDesc = ""
                sStatusValue = String.Empty
                sTrackValue = ""
                sMouseOverFormat = String.Empty
                sMouseOutFormat = String.Empty
                bJava = False
                sInnerValue = Mid(sHTML, Pos + Len(sSearch), lStartIndex - Pos - Len(sSearch))
                sOrgValue = sInnerValue
                ' gsFormatContent runs on the inner text before splitting, while sOrgValue keeps
                ' the raw text so the token can still be found for replacement.
                sInnerValue = gsFormatContent(oInfo, sInnerValue)
                sSplit = Split(sInnerValue, ";")
                ' Layout is desc;group;site;format;status;track;mouseover;mouseout;java. Missing
                ' fields stop the parse through the swallowed index error. An empty status field
                ' becomes "0", but a status field that is absent stays empty.
                Try
                    sOptionalDesc = sSplit(0)
                    lGroupID = glCInt(sSplit(1))
                    lSiteID = glCInt(sSplit(2))
                    lFormatID = glCInt(sSplit(3))
                    sStatusValue = sSplit(4)
                    If sStatusValue.Length = 0 Then
                        sStatusValue = "0"
                    End If
                    sTrackValue = sSplit(5)
                    sMouseOverFormat = sSplit(6)
                    sMouseOutFormat = sSplit(7)
                    bJava = gbCBool(sSplit(8))
                Catch
                End Try
                ' Only an explicit or parsed 0 for both group and site falls back to the current
                ' IDs. A token with just a description keeps oInfo's own group and site from the
                ' reset above.
                If lGroupID = 0 AndAlso lSiteID = 0 Then
                    lGroupID = oInfo.lCurrentGroupID
                    lSiteID = oInfo.lCurrentSiteID
                End If
                If lFormatID = 0 Then
                    lFormatID = oInfo.lCurrentFormatID
                End If
                ' Commas in the status fields become semicolons, because semicolons already
                ' separate the token's fields. The status set before gsGetLink is cleared right
                ' after it, so it applies to this one link only.
                If sStatusValue.Length > 0 Then
                    sStatusValue = Replace(sStatusValue, ",", ";", True)
                    sTrackValue = Replace(sTrackValue, ",", ";", True)
                    sMouseOverFormat = Replace(sMouseOverFormat, ",", ";", True)
                    sMouseOutFormat = Replace(sMouseOutFormat, ",", ";", True)
                    gStatusLinkSet(oInfo, sStatusValue, sTrackValue, sMouseOverFormat, sMouseOutFormat)
                End If
                ContentLink = gsGetLink(oInfo, sOptionalDesc, lSiteID, lGroupID, lFormatID, bJava)
                If sStatusValue.Length > 0 Then
                    gStatusLinkClear(oInfo)
                End If
                ' Replaces every copy of the exact raw token with the same link.
                sReturn = Replace(sReturn, sSearch & sOrgValue & sEnd, ContentLink, True)
            Else
                bExit = True
            End If
        Loop

        Return sReturn
    End Function

    ''' <summary>
    ''' Ermitteln der lokalen(aktuellen) ContentID
    ''' </summary>
    ''' <param name="oInfo">Infoobjekt</param>
    ''' <param name="lContentTypeID">ContentTypeID</param>
    ''' <returns>ContentID</returns>
    Private Overloads Function mlGetContentID(oInfo As ASPCMSInfo, lContentTypeID As Integer) As Integer
        ' Zero site and group mean the current page context, which is the only case that reads or
        ' writes mcolCacheContentID.
        Return mlGetContentID(oInfo, lContentTypeID, 0, 0)
    End Function

    ''' <summary>
    ''' Ermitteln der lokalen(aktuellen) ContentID
    ''' </summary>
    ''' <param name="oInfo">Infoobjekt</param>
    ''' <param name="lContentTypeID">ContentTypeID</param>
    ''' <returns>ContentID</returns>
    Private Overloads Function mlGetContentID(oInfo As ASPCMSInfo, lContentTypeID As Integer, _
            lSiteID As Integer, lGroupID As Integer) As Integer
        Dim lContentID As Integer
        Dim rs As FastRecordset
        Dim sTreeClause As String

        ' The cache key includes the current site, group and group tree. A cached ID is therefore
        ' reused only while all of these are unchanged on this instance.
        If lSiteID = 0 AndAlso lGroupID = 0 Then
            'aktuellen Inhalt erzeugen
            If mcolCacheContentID.bItemExists("ID_" & lContentTypeID & "_" & oInfo.lCurrentSiteID & "_" & oInfo.lCurrentGroupID & "_" & oInfo.sGroupTree) Then
                lContentID = CInt(mcolCacheContentID.Item("ID_" & lContentTypeID & "_" & oInfo.lCurrentSiteID & "_" & oInfo.lCurrentGroupID & "_" & oInfo.sGroupTree))
            End If
        End If
        If lContentID = 0 Then
            'Seitenbezogene Ableitung
            If Not (lSiteID = 0) Then
                lContentID = glGetDBValue(oInfo.oClientInfo, "ContentID", "tdCMSSiteContents", "SiteID=" & lSiteID & " AND ContentTypeID=" & lContentTypeID, 0, PublicEnums.wfEnumDataSources.wfSourceRooted)
            ElseIf Not (lGroupID = 0) Then

                lContentID = glGetDBValue(oInfo.oClientInfo, "ContentID", "tdCMSSiteGroupContents", "SiteGroupID=" & lGroupID & " AND ContentTypeID=" & lContentTypeID, 0, PublicEnums.wfEnumDataSources.wfSourceRooted)
            End If
            'Ableitung über aktuelle SiteID
            If lContentID = 0 Then
                ' The current site's own content is tried next, even when an explicit site or
                ' group was passed and had no match.
                If Not (oInfo.lCurrentSiteID = 0) Then
                    lContentID = glGetDBValue(oInfo.oClientInfo, "ContentID", "tdCMSSiteContents", "SiteID=" & oInfo.lCurrentSiteID & " AND ContentTypeID=" & lContentTypeID, 0, PublicEnums.wfEnumDataSources.wfSourceRooted)
                End If
                If lContentID = 0 Then
                    ' The current context uses the cached tree clause from oInfo. An explicit site
                    ' or group builds its own clause from its ancestor groups.
                    If lSiteID = 0 AndAlso lGroupID = 0 Then
                        sTreeClause = oInfo.sCacheTreeClause
                    Else
                        sTreeClause = msGetTreeClause(oInfo, lSiteID, lGroupID)
                    End If
                    ' Sorting sitegrouptree descending puts a tree string before any shorter
                    ' prefix of it, so the deepest ancestor comes first. The loop takes the first
                    ' non-zero ContentID.
                    rs = gfrsGetFastRecordset(oInfo.oClientInfo, "ContentID", "tdCMSSitegroups inner join tdCMSSiteGroupContents " & _
                            " on tdCMSSitegroups.sitegroupID = tdCMSSiteGroupContents.sitegroupID",
                            sTreeClause & " AND ContentTypeID=" & lContentTypeID, "", "sitegrouptree desc", PublicEnums.wfEnumDataSources.wfSourceRooted)
                    Do While ((Not rs.EOF) AndAlso (lContentID = 0))
                        lContentID = rs.Fields(0).lValue
                        rs.MoveNext()
                    Loop
                    rs.Close()
                End If

                ' Zero results are not cached, so a missing assignment causes the full chain of
                ' queries on every lookup.
                If (lSiteID = 0 AndAlso lGroupID = 0) AndAlso lContentID <> 0 Then
                    'In die Collection wird nur der aktuelle Inhaltsbaumknoten oder die ContentID für einen Inhaltsdeskriptor eingetragen
                    mcolCacheContentID.Add(lContentID, "ID_" & lContentTypeID & "_" & oInfo.lCurrentSiteID & "_" & oInfo.lCurrentGroupID & "_" & oInfo.sGroupTree, -1, -1)
                End If
            End If
        End If

        Return lContentID
    End Function

    ''' <summary>
    ''' Ermittelt die zur Verfügung liegenden Designs
    ''' </summary>
    ''' <param name="oInfo">Infoobjekt</param>
    ''' <param name="lDesign">Layout zurückgeben</param>
    ''' <param name="lFormat">Formatgabe zurückgeben</param>
    Private Sub mGetDesignID(oInfo As ASPCMSInfo, ByRef lDesign As Integer, ByRef lFormat As Integer)
        ' A site uses LayoutID and FormatID from tdCMSSites, and a group uses its ListLayoutID and
        ' ListFormatID.
        Dim rs As FastRecordset
        Dim sGroupTree As String

        If Not (oInfo.lSiteID = 0) Then
            rs = gfrsGetFastRecordset(oInfo.oClientInfo, "LayoutID,FormatID", "tdCMSSites", "SiteID=" & oInfo.lSiteID, "", "", PublicEnums.wfEnumDataSources.wfSourceRooted)
            If Not rs.EOF Then
                lDesign = rs.Fields(0).lValue
                lFormat = rs.Fields(1).lValue
            End If
            rs.Close()
        ElseIf Not (oInfo.lGroupID = 0) Then

            rs =
                gfrsGetFastRecordset(oInfo.oClientInfo, "ListLayoutID,ListFormatID", "tdCMSSiteGroups",
                                     "SiteGroupID=" & glCInt(oInfo.lGroupID), "", "", PublicEnums.wfEnumDataSources.wfSourceRooted)
            If Not rs.EOF Then
                lDesign = rs.Fields(0).lValue
                lFormat = rs.Fields(1).lValue
            End If
            rs.Close()
        End If

        ' Any part still zero is inherited from the groups in the cached tree clause, deepest
        ' first, and each part is filled on its own. If a site has layout 4 and format 0, its
        ' nearest group has list format 0 and the next has 7, the result is layout 4 and format 7.
        If lDesign = 0 OrElse lFormat = 0 Then
            sGroupTree = oInfo.sCacheTreeClause
            rs =
                gfrsGetFastRecordset(oInfo.oClientInfo, "ListLayoutID,ListFormatID", "tdCMSSiteGroups", sGroupTree, "", "sitegrouptree desc", PublicEnums.wfEnumDataSources.wfSourceRooted)
            Do While Not rs.EOF And (lDesign = 0 Or lFormat = 0)
                If lDesign = 0 Then lDesign = rs.Fields(0).lValue
                If lFormat = 0 Then lFormat = rs.Fields(1).lValue
                rs.MoveNext()
            Loop
            rs.Close()
        End If
    End Sub

    ''' <summary>
    ''' Ersetzung der Listenelemente
    ''' </summary>
    ''' <param name="oInfo">Infoobjekt</param>
    ''' <param name="sHTML">Zu verarbeitenden HTML-Code</param>
    ''' <returns>HTML-Code mit ersetzten Contentelementen</returns>
    Friend Function sReplaceList(oInfo As ASPCMSInfo, sHTML As String) As String
        Dim sReturn As String
        Dim lMenuID As Integer
        Dim lContentTypeID As Integer
        Dim Pos As Integer
        Dim lStartIndex As Integer
        Dim bExit As Boolean
        Dim sMenu As String
        Dim sMeldung As String
        Dim sTypeDesc As String
        Dim bUse As Boolean
        Dim bHasRight As Boolean

        sReturn = sHTML

        mlCall += 1
        If mlCall > 100 Then
            Throw New System.Exception("Rekursion festgestellt")
        End If

        lStartIndex = 1
        Do Until bExit
            ' Works like the $Menu: pass, but the resolved content may need a read permission
            ' before its output is used.
            Pos = InStr(lStartIndex, sHTML, "$List:", True)
            If Pos > 0 Then
                lStartIndex = InStr(Pos + 1, sHTML, "$", True)
                lContentTypeID = glCInt(Mid(sHTML, Pos + Len("$List:"), lStartIndex - Pos - Len("$List:")))
                lMenuID = mlGetContentID(oInfo, lContentTypeID)

                ' The CheckRights flag on the content decides whether permission is checked. A
                ' content ID of 0 reads the default False, so it goes on to the "not assigned"
                ' notice.
                bUse = gbGetDBValue(oInfo.oClientInfo, "CheckRights", "tdCMSContents", "ContentID = " & lMenuID, False, PublicEnums.wfEnumDataSources.wfSourceRooted)
                If bUse Then
                    ' Without read permission, the token is removed below instead of rendered, so
                    ' the user sees no trace of the list.
                    bHasRight = ASPCMSFunctions.gbCheckPermission(oInfo, lMenuID, 5000, dorrador.BusinessTasks.CMS.CMSPermissions.Permission.wfEmumCMSRights.wfRightRead)
                    If bHasRight Then
                        bUse = True
                    Else
                        bUse = False
                    End If
                Else
                    bUse = True
                End If

                If bUse Then
                    If (lMenuID <> 0) Then
                        sMenu = oInfo.oMenu.sGetMenu(oInfo, lContentTypeID, lMenuID)
                        sReturn = Replace(sReturn, "$List:" & lContentTypeID & "$", sMenu, True)
                    Else
                        sTypeDesc =
                            gsGetDBValue(oInfo.oClientInfo, "ContentTypeDesc", "tdCMSContentTypes",
                                         "ContentTypeID=" & lContentTypeID, CStr(lContentTypeID), PublicEnums.wfEnumDataSources.wfSourceRooted)
                        sMeldung = "Listen - Inhaltstyp: [$1$] wurde nicht zugeordnet (ID:$2$)"
                        sMeldung = gsTranslateUserLanguage(oInfo.oClientInfo, sMeldung, oInfo.sLanguage)
                        sMeldung = Replace(sMeldung, "$1$", sTypeDesc, True)
                        sMeldung = Replace(sMeldung, "$2$", lContentTypeID, True)
                        sReturn = Replace(sReturn, "$List:" & lContentTypeID & "$", sMeldung, True)
                    End If
                Else
                    sReturn = Replace(sReturn, "$List:" & lContentTypeID & "$", "", True)
                End If
            Else
                bExit = True
            End If
        Loop
        mlCall -= 1

        Return sReturn
    End Function

    ''' <summary>
    ''' Initialisierung der Objekttypabhängigen Funktionen
    ''' </summary>
    ''' <param name="oInfo">Infoobjekt</param>
    ''' <param name="lSiteID">Aktuelle SiteID</param>
    ''' <param name="lSiteTypeID">Typ ID für die Ermittlung der Funktion sonst aktuelle SiteID ermitteln</param>
    ''' <returns>True/False true wenn alle Funktionen initialisiert sind sonst false</returns>
    Public Function bInitSiteType(oInfo As ASPCMSInfo, lSiteID As Integer, _
                Optional ByVal lSiteTypeID As Integer = 0) As Boolean
        Dim sSplit As String()
        Dim sDLL As String = ""
        Dim sFullName As String = ""
        Dim sFunctions As String
        Dim oInit As wfICMSAddin.ICMSAddinInit

        ' A site type of 0 needs no setup and counts as success.
        If lSiteTypeID = 0 Then
            Return True
        Else
            ' The cached string is "dll;fullname", built by joining two columns with ';'. Any
            ' non-empty value therefore splits into at least two parts.
            sFunctions = Me.sCacheActionClass(oInfo, lSiteTypeID)
            If Not String.IsNullOrEmpty(sFunctions) Then
                sSplit = Split(sFunctions, ";")
                sDLL = sSplit(0)
                sFullName = sSplit(1)
            End If
            If Not String.IsNullOrEmpty(sDLL) Then
                ' The add-in class is created by oInfo from the DLL and the full type name. If it
                ' cannot be created, this is logged and False is returned without calling the
                ' add-in.
                oInit = oInfo.oAddinInitClass(sDLL, sFullName)
                If oInit Is Nothing Then
                    oInfo.oClientInfo.LogSysEvent("Fehler bei Erzeugung von Funktionscontainer - BusinessTaskFullName:" & sFullName & " in der DLL: " & sDLL)
                    Return False
                End If
                'Class initialisieren
                Return oInit.gbInitSiteType(oInfo, lSiteTypeID)
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads the popup site, script include and body tag of the current site, or of the group when
    ''' there is no site, and puts them into oInfo's body settings. Returns True on every path.
    ''' </summary>
    Public Function mbSetBodyScript(oInfo As ASPCMSInfo) As Boolean
        Dim lPopupID As Integer
        Dim sInclude As String
        Dim sBodyTag As String
        Dim rs As Recordset
        Dim sBrowser As String
        Dim bJS As Boolean
        Dim oBrowser As HttpBrowserCapabilities

        sInclude = ""
        sBodyTag = ""

        Try
            ' If reading the browser capabilities fails, this falls back to "IE" without script
            ' support, which turns off the popup branch below.
            oBrowser = oInfo.oRequest.Browser
            sBrowser = oBrowser.Browser
            bJS = ((oBrowser.EcmaScriptVersion.Major >= 1))

        Catch ex As System.Exception
            sBrowser = "IE"
            bJS = False
        End Try

        If Not oInfo.lSiteID = 0 Then
            rs = grsGetDBRecordset(oInfo.oClientInfo, "PopupSiteID,ScriptInclude,BodyTag", "tdCMSSites", "SiteID=" & oInfo.lSiteID, "", "", PublicEnums.wfEnumDataSources.wfSourceRooted)
        Else
            rs = grsGetDBRecordset(oInfo.oClientInfo, "PopupSiteID,ScriptInclude,BodyTag", "tdCMSSiteGroups ", "SiteGroupID=" & oInfo.lGroupID, "", "", PublicEnums.wfEnumDataSources.wfSourceRooted)
        End If
        If Not rs.EOF Then
            lPopupID = rs("PopupSiteID").lValue
            sInclude = rs("ScriptInclude").sValue
            sBodyTag = rs("BodyTag").sValue
        End If
        rs.Close()

        ' The body tag is appended, not assigned, so each call adds the stored tag once more to
        ' oInfo.sBodyTag.
        oInfo.sBodyTag &= sBodyTag


        gbAddScriptInclude(oInfo, sInclude)

        'Popup element->IE 5.5 oder höher-> onload in window.open übertragen
        If sBrowser = "IE" AndAlso bJS AndAlso lPopupID <> 0 Then
            If oInfo.bUseScript Then
                oInfo.sBodyScript = "onload=""try {" & oInfo.wfCacheOnLoadScript & " monload();} catch (e) {} window.open('" & gsActionCMS(oInfo, lPopupID, 0) & "','','menubar=no,fullscreen=no,scrollbars=no,location=no,toolbar=no,resizable=yes,status=yes,');"""
            Else
                oInfo.sBodyScript = "onload=""window.open('" & gsActionCMS(oInfo, lPopupID, 0) & "','','menubar=no,fullscreen=no,scrollbars=no,location=no,toolbar=no,resizable=yes,status=yes,');"""
            End If
        Else
            ' Without a popup, sBodyScript is written only when bUseScript is set. Otherwise it
            ' keeps whatever value it had.
            If oInfo.bUseScript Then oInfo.sBodyScript = "onload=""try {" & oInfo.wfCacheOnLoadScript & "monload();} catch (e) {} """
        End If

        Return True
    End Function

    ''' <summary>
    ''' Ermitteln der Container-Action und deren Funktionen
    ''' </summary>
    ''' <param name="oInfo">Infoobjekt</param>
    ''' <param name="lSiteTypeID">Objekttyp</param>
    ''' <value>Objektcontainer mit den Funktionen</value>
    Default Public ReadOnly Property sCacheActionClass(oInfo As ASPCMSInfo, lSiteTypeID As Integer) As String
        Get
            ' Only site types whose class has InitSiteType=-1 are found. A type without such a row
            ' yields and caches an empty string, which bInitSiteType treats as nothing to
            ' initialize.
            Dim rs As FastRecordset
            Dim sFunctions As String

            sFunctions = ""
            If mcolCacheShowClass.bItemExists("ID" & lSiteTypeID) Then
                sFunctions = CStr(mcolCacheShowClass.Item("ID" & lSiteTypeID))
            Else
                rs = gfrsGetFastRecordset(oInfo.oClientInfo, "ActionClass,BusinessTaskFullName", "tdCMSSiteTypeClasses inner join tdCMSSiteTypes on tdCMSSiteTypeClasses.SiteTypeClassID = tdCMSSiteTypes.SiteTypeClassID", "InitSiteType=-1 and SiteTypeID=" & lSiteTypeID, "", "", PublicEnums.wfEnumDataSources.wfSourceRooted)
                If Not rs.EOF Then
                    sFunctions = rs(0).sValue & ";" & rs(1).sValue
                End If
                rs.Close()
                mcolCacheShowClass.Add(sFunctions, "ID" & lSiteTypeID, -1, -1)
            End If

            Return sFunctions
        End Get
    End Property

    ''' <summary>
    ''' Kontrolliert den Aufruf des Desktopobjektes
    ''' </summary>
    ''' <param name="oInfo">Infoobjekt</param>
    Private Function msCheckDesktop(oInfo As ASPCMSInfo) As String
        Dim lMainSiteID As Integer

        ' Denial applies only when the general property names the requested group, that property
        ' is non-zero, and the current user name is exactly "Shop". In every other case an empty
        ' string lets rendering continue.
        lMainSiteID = glGetGeneralProperty(oInfo.oClientInfo, "InfoViewCMSGroupID", 0, 0, 0)
        If lMainSiteID = glCInt(oInfo.lGroupID) AndAlso lMainSiteID <> 0 Then
            'Hier den Zugriff verhindern
            If oInfo.oClientInfo.oClientProperties.sCurrentUser = "Shop" Then

                Return "Sie haben keine Berechtigung."
            End If
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Applies each default status row of the current group through gbStatusSetValue, in the order
    ''' returned. With no group, nothing is set.
    ''' </summary>
    Private Sub mInitGroupStatus(oInfo As ASPCMSInfo)
        If oInfo.lGroupID = 0 Then
            Exit Sub
        End If
        Dim rs As FastRecordset
        rs = gfrsGetFastRecordset(oInfo.oClientInfo, "StatusID,StatusValue", "tdCMSSiteGroupStatusDefault", "SiteGroupID=" & glCInt(oInfo.lGroupID), "", "", PublicEnums.wfEnumDataSources.wfSourceRooted)
        Do While Not rs.EOF
            gbStatusSetValue(oInfo, rs(0).lValue, rs(1).sValue)
            rs.MoveNext()
        Loop
        rs.Close()
    End Sub

    ''' <summary>
    ''' Ersetzung der DirectContent-Element
    ''' </summary>
    ''' <param name="oInfo">Infoobjekt</param>
    ''' <param name="sHTML">Zu verarbeitenden HTML-Code</param>
    ''' <returns>HTML-Code mit ersetzten Contentelementen</returns>
    Private Function msReplaceDirectContent(oInfo As ASPCMSInfo, sHTML As String) As String
        Dim sReturn As String
        Dim lContentID As Integer
        Dim lContentTypeID As Integer
        Dim Pos As Integer
        Dim lStartIndex As Integer
        Dim bExit As Boolean
        Dim sContent As String

        sReturn = sHTML

        mlCall += 1
        If mlCall > 100 Then
            Throw New System.Exception("Rekursion festgestellt")
        End If

        lStartIndex = 1
        Do Until bExit
            ' Token layout is $DirectContent:<ContentID>$. The content type is read from the
            ' content itself, so no site or group lookup is involved.
            Pos = InStr(lStartIndex, sHTML, "$DirectContent:", True)
            If Pos > 0 Then
                lStartIndex = InStr(Pos + 1, sHTML, "$", True)
                ' A missing closing '$' ends the loop through bExit. Continue Do goes back to the
                ' loop test, which then exits.
                If lStartIndex = 0 Then
                    bExit = True
                    Continue Do
                End If
                lContentID = glCInt(Mid(sHTML, Pos + Len("$DirectContent:"), lStartIndex - Pos - Len("$")))
                lContentTypeID = glGetDBValue(oInfo.oClientInfo, "ContentTypeID", "tdCMSContents", "ContentID=" & lContentID, 0, PublicEnums.wfEnumDataSources.wfSourceRooted)
                ' An unknown content ID, or one with type 0, has its token removed without a
                ' notice.
                If Not (lContentTypeID = 0) Then
                    'Contentbestimmung
                    sContent = oInfo.oContent.sGetContent(oInfo, lContentID, lContentTypeID)
                    'Ersetzung des Content
                    If oInfo.oCMSInfos.lProp("TEMPNoCache" & lContentID, 0) = 0 Then
                        sReturn = Replace(sReturn, "$DirectContent:" & lContentID & "$", sContent, True)
                    Else
                        sReturn = ReplaceFirst(sReturn, "$DirectContent:" & lContentID & "$", sContent, True)
                    End If
                    lStartIndex += 1
                Else
                    'Hier Inhalt entfernen
                    sReturn = Replace(sReturn, "$DirectContent:" & lContentID & "$", "", True)
                End If
            Else
                bExit = True
            End If
        Loop
        mlCall -= 1

        Return sReturn
    End Function

    ''' <summary>
    ''' Ermittelt den Ausdruck für die aktuellen Knoten des Inhaltsbaums
    ''' </summary>
    ''' <param name="oInfo">Infoobjekt</param>
    ''' <param name="lSiteID">ID der Seite</param>
    ''' <param name="lGroupID">ID der Gruppe</param>
    ''' <returns>Ausdruck zum Herausfinden der aktuellen Knoten</returns>
    Private Function msGetTreeClause(oInfo As ASPCMSInfo, lSiteID As Integer, lGroupID As Integer) As String
        Dim sGroupTree As String

        ' With no group, the tree comes from the site's main group. An unknown site or group gives
        ' an empty tree.
        If lGroupID = 0 Then
            sGroupTree = gsGetDBValue(oInfo.oClientInfo, "SiteGroupTree", "tdCMSSites inner join tdCMSSiteGroups on tdCMSSites.MainSiteGroupID = tdCMSSiteGroups.SiteGroupID ", "SiteID=" & lSiteID, "", PublicEnums.wfEnumDataSources.wfSourceRooted)
        Else
            sGroupTree = gsGetDBValue(oInfo.oClientInfo, "SiteGroupTree", "tdCMSSiteGroups ", "SiteGroupID=" & lGroupID, "", PublicEnums.wfEnumDataSources.wfSourceRooted)
        End If
        Dim sArray As String()
        sArray = Split(sGroupTree, ".")
        Dim sCheckTree As String
        Dim sTree As String
        sCheckTree = ""
        sTree = ""
        ' The last split element is skipped, so only segments followed by a '.' count. Tree
        ' "1.5.9." gives "1.", "1.5." and "1.5.9.", ORed as sitegrouptree equality tests and
        ' quoted by gsStr2Sql.
        For i As Integer = 0 To UBound(sArray) - 1
            sTree = sTree & sArray(i) & "."
            If Not String.IsNullOrEmpty(sCheckTree) Then sCheckTree &= " or "
            sCheckTree &= " sitegrouptree = " & gsStr2Sql(sTree)
        Next
        ' An empty tree gives "(1=1)", so the caller's query then matches groups from the whole
        ' tree, not only ancestors.
        If String.IsNullOrEmpty(sCheckTree) Then sCheckTree = "1=1"
        Return "(" & sCheckTree & ")"
    End Function

End Class
