' Shared helpers for a CMS front end. They keep each visitor's page state in the ASPCMSInfo passed
' to every call and turn that state into links, markup and database rows. Status values are stored
' as Status_<id> and temp_Status_<id> entries in oCMSInfos: setters clear dependent statuses and
' list paging, getters prefer formulas and temporary values, and gsActionCMS folds the encrypted
' status link, tree mode, mode, marketing key and language into page URLs. Content helpers resolve
' paired $...Start$/$...End$ markers for translation, arithmetic, number and date formatting and
' status encryption. gbCreateRobotIndexing rebuilds the URL-rewriting folder, its placeholder
' .aspx files, the tdCMSDirectPage rows, an index page and the robots.txt files, in that order.
Option Strict Off
Imports System.Web
Imports dorrador.Sys
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.CMS.CMSPermissions

Public Class ASPCMSFunctions

    ''' <summary>
    ''' Key used by both gsEncryptDirectCMSPassword and gsDecryptDirectCMSPassword, so a value
    ''' encrypted by one is read back by the other.
    ''' </summary>
    Private Const msDirectCMSKey As String = "<DIRECT_CMS_KEY>"

    ''' <summary>Übersetzungsfunktion für Portal</summary>
    ''' <param name="oInfo">Aktuelles ASPCMSInfo-Objekt.</param>
    ''' <param name="sText">Zu übersetzender Text.</param>
    ''' <remarks>
    ''' Benutzt bei diesem Aufruf KEINE Übersetzungskategorie.
    ''' Geht von /erp/language/Portal aus.
    ''' </remarks>
    Public Shared Function gsTranslatePortal(ByVal oInfo As ASPCMSInfo, ByVal sText As String) As String
        ' Passes an empty key ID with the wfTranslation category. gsTranslationCategory has no
        ' case for that category, so the dictionary is queried without any context prefix.
        Return gsTranslatePortal(oInfo, sText, "", ASPCMSInfo.wfEnumTranslationCategory.wfTranslation)
    End Function

    ''' <summary>
    ''' The integer key is converted to text and handed to the string overload, so both give the
    ''' same context; for example ID 12 with wfTranslationSite becomes "S:12".
    ''' </summary>
    Public Shared Function gsTranslatePortal(ByVal oInfo As ASPCMSInfo, ByVal sText As String,
     ByVal lKeyID As Integer, ByVal lCategory As ASPCMSInfo.wfEnumTranslationCategory) As String
        Return gsTranslatePortal(oInfo, sText, CStr(lKeyID), lCategory)
    End Function

    Public Shared Function gsTranslatePortal(ByVal oInfo As ASPCMSInfo, ByVal sText As String,
     ByVal sKeyID As String, ByVal lCategory As ASPCMSInfo.wfEnumTranslationCategory) As String
        ' The context string comes from gsTranslationCategory and is empty when context
        ' translation is off in oInfo, so the same text then translates the same way for every
        ' site, group and item.
        Return Sys.Main.Dictionary.gsTranslateUserLanguage(oInfo.oClientInfo, sText, oInfo.sLanguage, gsTranslationCategory(oInfo, lCategory, sKeyID))
    End Function

#Region " Status Functions"

    ''' <summary>
    ''' Converts the value with CStr, so 3 is stored as "3" and compares equal to a stored "3" in
    ''' the string overload.
    ''' </summary>
    Public Shared Function gbStatusSetValue(ByVal oInfo As ASPCMSInfo, ByVal lStatus As Integer, ByVal lValue As Integer) As Boolean
        Return gbStatusSetValue(oInfo, lStatus, CStr(lValue))
    End Function

    Public Shared Function gbStatusSetValue(ByVal oInfo As ASPCMSInfo, ByVal lStatus As Integer, ByVal sValue As String) As Boolean
        ' Under Option Strict Off the integer status ID is tested as a Boolean. Status ID 0 does
        ' nothing at all; any other ID, including a negative one, is processed.
        If lStatus Then
            ' A missing status reads as "" here, so setting "" on a status that was never set
            ' counts as unchanged and clears no dependent state.
            If sValue <> oInfo.oCMSInfos.sProp("Status_" & lStatus, "") Then
                ' tdCMSStatusDelete lists, for this status, other status IDs that depend on it.
                ' Each one found is removed from oCMSInfos, so later reads of it return the empty
                ' or 0 default.
                Dim rs As FastRecordset = DataMethods.gfrsGetFastRecordsetCache(oInfo.oClientInfo, "StatusIDDelete", "tdCMSStatusDelete", "StatusID=" & lStatus,
                "", "", PublicEnums.wfEnumDataSources.wfSourceDB)
                While rs.EOF = False
                    oInfo.oCMSInfos.gbRemoveProperty("Status_" & rs.Fields(0).lValue)
                    rs.MoveNext()
                End While
                rs.Close()
                ' For every list tied to this status in tdCMSStatusResetList, both stored paging
                ' keys of that list are removed, so the list does not keep a page position chosen
                ' under the old status value.
                rs = DataMethods.gfrsGetFastRecordsetCache(oInfo.oClientInfo, "ListID", "tdCMSStatusResetList", "StatusID=" & lStatus,
                        "", "", PublicEnums.wfEnumDataSources.wfSourceDB)
                While rs.EOF = False
                    oInfo.oCMSInfos.gbRemoveProperty("List_Page_" & rs.Fields(0).lValue)
                    oInfo.oCMSInfos.gbRemoveProperty("List_Pages_" & rs.Fields(0).lValue)
                    rs.MoveNext()
                End While
                rs.Close()
            End If

            ' The value is written, and the StatusSet after-event raised with the status ID as
            ' text and oInfo as the object, even when the value did not change. Handlers therefore
            ' see repeated sets as well.
            oInfo.oCMSInfos.set_Prop("Status_" & lStatus, sValue)
            Sys.Main.SysEvents.gbRaiseAfterEventObject(oInfo.oClientInfo, "CMS", "StatusSet", CStr(lStatus), oInfo, "")
        End If
        Return False
    End Function

    ''' <summary>
    ''' Integer read without temporary values. Unlike gsStatusGetValue, this path never consults a
    ''' StatusFormular_ entry.
    ''' </summary>
    Public Shared Function glStatusGetValue(ByVal oInfo As ASPCMSInfo, ByVal lStatusID As Integer) As Integer
        Return glStatusGetValue(oInfo, lStatusID, False)
    End Function

    ''' <summary>
    ''' With bWithTemp, an existing temp_Status_&lt;id&gt; entry wins even if it holds 0. Otherwise
    ''' the committed Status_&lt;id&gt; value is returned, or 0 when it is missing.
    ''' </summary>
    Public Shared Function glStatusGetValue(ByVal oInfo As ASPCMSInfo, ByVal lStatusID As Integer, ByVal bWithTemp As Boolean) As Integer
        If bWithTemp Then
            If oInfo.oCMSInfos.bPropExists("temp_Status_" & lStatusID) Then
                Return oInfo.oCMSInfos.lProp("temp_Status_" & lStatusID, 0)
            Else
                Return oInfo.oCMSInfos.lProp("Status_" & lStatusID, 0)
            End If
        Else
            Return oInfo.oCMSInfos.lProp("Status_" & lStatusID, 0)
        End If
    End Function

    Public Shared Function glsStatusGetValue(ByVal oInfo As ASPCMSInfo, ByVal sStatusID As String) As Integer
        ' The text ID is parsed with glCInt, and temporary values are ignored.
        Return glStatusGetValue(oInfo, DataTypeFunctions.glCInt(sStatusID), False)
    End Function

    Public Shared Function gsStatusGetValue(ByVal oInfo As ASPCMSInfo, ByVal lStatusID As Integer) As String
        Return gsStatusGetValue(oInfo, lStatusID, False)
    End Function

    Public Shared Function gsStatusGetValue(ByVal oInfo As ASPCMSInfo, ByVal lStatusID As Integer, ByVal bWithTemp As Boolean) As String
        Return gsStatusGetValue(oInfo, lStatusID, bWithTemp, False)
    End Function

    ''' <summary>
    ''' Gibt den Status-Wert zurück
    ''' </summary>
    ''' <param name="oInfo"></param>
    ''' <param name="lStatusID"></param>
    ''' <param name="bWithTemp"></param>
    ''' <param name="bOnlyTemp"></param>
    ''' <returns>
    ''' Der Statuswert wird wie folgt ermittelt:
    ''' Finden sich in den CMSInfos eine per VBS gebildete Formel, wird der Rückgabewert hieraus ermittelt
    ''' Enthält bWithTemp true, wird zunächst nach einem temporären Statuswert geschaut und dieser zurückgegeben, sonst
    ''' wird der endgültige Wert herangezogen. Im Falle von Enthält bWithOnlyTemp true, wird ausschließlich der temporäre
    ''' Wert zurückgegeben. 
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function gsStatusGetValue(ByVal oInfo As ASPCMSInfo, ByVal lStatusID As Integer, ByVal bWithTemp As Boolean, ByVal bOnlyTemp As Boolean) As String
        Dim sOutput As String
        ' A non-empty StatusFormular_<id> takes priority over both temporary and committed values.
        ' Its text is passed through sReplaceCMSInfo and returned, so bWithTemp and bOnlyTemp have
        ' no effect in that case.
        If oInfo.oCMSInfos.sProp("StatusFormular_" & lStatusID, "") <> "" Then
            sOutput = oInfo.oCMSInfos.sProp("StatusFormular_" & lStatusID, "")
            sOutput = oInfo.oSite.sReplaceCMSInfo(oInfo, sOutput)
            Return sOutput
        Else
            If bWithTemp Then
                If oInfo.oCMSInfos.bPropExists("temp_Status_" & lStatusID) Then
                    Return oInfo.oCMSInfos.sProp("temp_Status_" & lStatusID, "")
                Else
                    ' bOnlyTemp matters only together with bWithTemp: with both True and no
                    ' temporary entry, the result is "" instead of the committed value.
                    If Not bOnlyTemp Then
                        Return oInfo.oCMSInfos.sProp("Status_" & lStatusID, "")
                    Else
                        Return ""
                    End If
                End If
            Else
                Return oInfo.oCMSInfos.sProp("Status_" & lStatusID, "")
            End If
        End If
    End Function

    Public Shared Function gsStatusGetValue(ByVal oInfo As ASPCMSInfo, ByVal sStatusID As String) As String
        ' The text ID is parsed with glCInt and routed to the three-argument overload, so
        ' temporary values are ignored and a formula still takes priority.
        Return gsStatusGetValue(oInfo, DataTypeFunctions.glCInt(sStatusID), False)
    End Function

    Public Shared Function gbOrigCallSubmit(ByVal oinfo As ASPCMSInfo) As Boolean
        ' Returns True for the first call (ID 0) or when the current call ID is exactly one above
        ' the last one. For example, current 5 after last 4 gives True, while current 5 after last
        ' 3 gives False.
        If oinfo.lCurrentPageCallID = 0 Then
            Return True
        ElseIf oinfo.lCurrentPageCallID - 1 = oinfo.lLastPageCallID Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region " Customizations für CMS"

    Public Shared Function gbAddScriptInclude(ByVal oInfo As ASPCMSInfo, ByVal sScriptIncludes As String) As Boolean
        ' Splits on ";" and adds each non-empty entry once, keyed by its own text.
        ' "a.js;;b.js;a.js" therefore adds a.js and b.js, and the empty middle entry is skipped.
        Dim sScripts() As String = StringFunctions.Split(sScriptIncludes, ";")
        Dim sScript As String
        For Each sScript In sScripts
            If Not String.IsNullOrEmpty(sScript) Then
                If Not oInfo.mcolScriptInclude.bItemExists(sScript) Then
                    oInfo.mcolScriptInclude.Add(sScript, sScript, -1, -1)
                End If
            End If
        Next
        Return True
    End Function

    Public Shared Function gbAddCSSLinks(ByVal oInfo As ASPCMSInfo, ByVal sScriptIncludes As String) As Boolean
        ' Same splitting and duplicate rule as gbAddScriptInclude, but it fills the CSS link
        ' collection, which is kept separate from the script includes.
        Dim sScripts() As String = StringFunctions.Split(sScriptIncludes, ";")
        Dim sScript As String
        For Each sScript In sScripts
            If Not String.IsNullOrEmpty(sScript) Then
                If Not oInfo.mcolCSSLinkInclude.bItemExists(sScript) Then
                    oInfo.mcolCSSLinkInclude.Add(sScript, sScript, -1, -1)
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Gibt Pfadprefix zurueck
    ''' </summary>
    ''' <param name="oInfo">ASPCMSInfo-Objekt</param>
    ''' <returns>Pfadprefix (WebPageRoot/CustomUpload/Datenbank/WebShop/)</returns>
    Public Shared Function gsGetPathPrefix(ByVal oInfo As ASPCMSInfo) As String
        Return gsGetPathPrefix(oInfo, True)
    End Function

    Public Shared Function gsGetPathPrefix(ByVal oInfo As ASPCMSInfo, ByVal bImages As Boolean) As String
        ' The database name comes from sCurrentDatabase(True). With web root R and database D, the
        ' result is R/CustomUpload/D/WebShop/ for images and R/CustomUpload/D/ otherwise.
        Dim sDatabase As String = oInfo.oClientInfo.oClientProperties.sCurrentDatabase(True)

        If bImages Then
            Return oInfo.sWebPageRoot & "/CustomUpload/" & sDatabase & "/WebShop/"
        Else
            Return oInfo.sWebPageRoot & "/CustomUpload/" & sDatabase & "/"
        End If
    End Function

#End Region

#Region " Statuslink"

    Public Shared Sub gStatusLinkSet(ByVal oInfo As ASPCMSInfo, ByVal lStatusID As Integer, ByVal sStatusValue As String)
        ' Passes 0 for both the site type field and the layout; these appear as "0" in the encoded
        ' link.
        gStatusLinkSet(oInfo, lStatusID, sStatusValue, 0, 0)
    End Sub

    Public Shared Sub gStatusLinkSet(ByVal oInfo As ASPCMSInfo, ByVal sStatusIDs As String, ByVal sStatusValues As String, ByVal sSiteTypeFieldIDs As String, ByVal sLayoutIDs As String)
        ' Status "0" with no values means the link is re-encoded from the status IDs and values
        ' already stored in oInfo. Only the field and layout parts then come from the arguments.
        If sStatusIDs = "0" And String.IsNullOrEmpty(sStatusValues) Then
            sStatusIDs = oInfo.sStatusLinkStatus
            sStatusValues = oInfo.sStatusLinkValue
        Else
            ' Lists arrive separated by ";", but ";" separates the four parts of the encoded text,
            ' so inner separators become "$!$"; for example "3;7" becomes "3$!$7". gsActionCMS
            ' splits them again on "$!$".
            sStatusIDs = StringFunctions.Replace(sStatusIDs, ";", "$!$", True)
            sStatusValues = StringFunctions.Replace(sStatusValues, ";", "$!$", True)
        End If
        sSiteTypeFieldIDs = StringFunctions.Replace(sSiteTypeFieldIDs, ";", "$!$", True)
        sLayoutIDs = StringFunctions.Replace(sLayoutIDs, ";", "$!$", True)
        oInfo.sStatusLinkStatus = sStatusIDs
        oInfo.sStatusLinkValue = sStatusValues
        ' The plain text has four parts, status;values;fields;layouts, for example
        ' "3$!$7;a$!$b;0;0", and is encrypted with the Statuskodierung key.
        Dim sRet As String = XmlFunctions.gsXMLEncrypt(oInfo.sStatusLinkStatus & ";" & oInfo.sStatusLinkValue & ";" & sSiteTypeFieldIDs & ";" & sLayoutIDs,
                "Statuskodierung")
        ' Keeps the encrypted text from its eighth character on, dropping 7 leading and 8 trailing
        ' characters; a 40-character result yields the 25 characters at positions 8 to 32. The
        ' tree mode, encrypted status values and refresh key are trimmed the same way.
        oInfo.sStatusLink = StringFunctions.Mid(sRet, 8, StringFunctions.Len(sRet) - 15)
        ' Each set pushes "status;values;link" onto the history, so gStatusLinkClear can step back
        ' to the link that was current before.
        oInfo.mcolStatusHistory.Add(oInfo.sStatusLinkStatus & ";" & oInfo.sStatusLinkValue & ";" & oInfo.sStatusLink, "", -1, -1)

    End Sub

    Public Shared Sub gStatusLinkSet(ByVal oInfo As ASPCMSInfo, ByVal lStatusID As Integer, ByVal sStatusValue As String, ByVal lSiteTypeFieldID As Integer, ByVal lLayoutID As Integer)
        ' The integer IDs are converted with gsCStr, so site type field 0 and layout 0 become "0"
        ' in the encoded text.
        gStatusLinkSet(oInfo,
            DataTypeFunctions.gsCStr(lStatusID),
            sStatusValue,
            DataTypeFunctions.gsCStr(lSiteTypeFieldID),
            DataTypeFunctions.gsCStr(lLayoutID)
         )
    End Sub

#End Region

    Public Shared Sub gStatusLinkClear(ByVal oInfo As ASPCMSInfo)
        ' The default clear steps back one history entry rather than wiping the whole history.
        gStatusLinkClear(oInfo, False)
    End Sub

    Public Shared Sub gStatusLinkClear(ByVal oInfo As ASPCMSInfo, ByVal bAll As Boolean)
        Dim sItem As String
        Dim sInfo() As String
        If bAll Then
            ' bAll replaces the history with a new empty collection and blanks the status IDs,
            ' values and link together.
            oInfo.mcolStatusHistory = New Sys.Tools.Collection()
            oInfo.sStatusLinkStatus = String.Empty
            oInfo.sStatusLinkValue = String.Empty
            oInfo.sStatusLink = String.Empty
        Else
            ' With two or more entries, the second-to-last entry (zero-based index Count-2)
            ' becomes current again and the last is removed. For example, history A,B,C restores B
            ' and leaves A,B.
            If oInfo.mcolStatusHistory.Count > 1 Then
                sItem = oInfo.mcolStatusHistory(oInfo.mcolStatusHistory.Count - 2)
                ' Entries were written as "status;values;link" with inner lists already joined by
                ' "$!$", so parts 0 to 2 map back onto the three fields.
                sInfo = StringFunctions.Split(sItem, ";")

                oInfo.sStatusLinkStatus = sInfo(0)
                oInfo.sStatusLinkValue = sInfo(1)
                oInfo.sStatusLink = sInfo(2)
                sInfo = Nothing

                oInfo.mcolStatusHistory.Remove(oInfo.mcolStatusHistory.Count - 1)
            Else
                ' With one entry or none there is nothing to return to, so the history is emptied
                ' and all three link fields are blanked.
                If oInfo.mcolStatusHistory.Count = 1 Then oInfo.mcolStatusHistory.Remove(0)
                oInfo.sStatusLinkStatus = String.Empty
                oInfo.sStatusLinkValue = String.Empty
                oInfo.sStatusLink = String.Empty
            End If
        End If

    End Sub

    Public Shared Sub gStatusTreeSet(ByVal oInfo As ASPCMSInfo, ByVal sBaseEntityTree As String, ByVal sTreeField As String)
        ' Encodes "tree;field" with the same key and trimming as the status link. gsActionCMS
        ' appends the result as TreeMode while sStatusTree is non-empty.
        Dim sRet As String = XmlFunctions.gsXMLEncrypt(sBaseEntityTree & ";" & sTreeField,
              "Statuskodierung")
        oInfo.sStatusTree = StringFunctions.Mid(sRet, 8, StringFunctions.Len(sRet) - 15)
    End Sub

    Public Shared Sub gStatusTreeClear(ByVal oInfo As ASPCMSInfo)
        ' Once cleared, URLs built afterwards by gsActionCMS no longer carry a TreeMode parameter.
        oInfo.sStatusTree = ""
    End Sub

    Public Shared Function gsStatusGetTreeValue(ByVal oInfo As ASPCMSInfo, ByVal sTreeType As String) As String
        ' An empty tree type falls back to "CMSSiteGroups", and the value is read from
        ' Tree_<type>, "" when missing; gbStatusSetTreeValue applies the same default when
        ' writing.
        If String.IsNullOrEmpty(sTreeType) Then
            sTreeType = "CMSSiteGroups"
        End If
        Return oInfo.oCMSInfos.sProp("Tree_" & sTreeType, "")
    End Function

    Public Shared Function gbStatusSetTreeValue(ByVal oInfo As ASPCMSInfo, ByVal sTreeType As String, ByVal sValue As String) As Boolean
        If String.IsNullOrEmpty(sTreeType) Then
            sTreeType = "CMSSiteGroups"
        End If
        ' Stores under the same Tree_<type> key that gsStatusGetTreeValue reads, and returns True
        ' in every case.
        oInfo.oCMSInfos.set_Prop("Tree_" & sTreeType, sValue)
        Return True
    End Function

    Public Shared Function gsGetLink(ByVal oinfo As ASPCMSInfo, ByVal sDesc As String, ByVal lSiteID As Integer, ByVal lGroupID As Integer, ByVal lFormat As Integer) As String
        Return gsGetLink(oinfo, sDesc, lSiteID, lGroupID, lFormat, False)
    End Function

    Public Shared Function gsGetLink(ByVal oinfo As ASPCMSInfo, ByVal sDesc As String, ByVal lSiteID As Integer, ByVal lGroupID As Integer, ByVal lFormat As Integer, ByVal bNewWindow As Boolean) As String
        Return gsGetLink(oinfo, sDesc, lSiteID, lGroupID, lFormat, bNewWindow, "")
    End Function

    Public Shared Function gsGetLink(ByVal oinfo As ASPCMSInfo, ByVal sDesc As String, ByVal lSiteID As Integer, ByVal lGroupID As Integer, ByVal lFormat As Integer, ByVal bNewWindow As Boolean, ByVal sScript As String) As String

        Dim fs As New FastString
        Dim sFont As String
        Dim sLink As String
        ' The group translation runs first and the site translation is applied to its output. With
        ' both IDs set, the site category's translation of the group-translated text is what
        ' appears.
        If lGroupID <> 0 Then
            sDesc = gsTranslatePortal(oinfo, sDesc, lGroupID, ASPCMSInfo.wfEnumTranslationCategory.wfTranslationSiteGroup)
        End If
        If lSiteID <> 0 Then
            sDesc = gsTranslatePortal(oinfo, sDesc, lSiteID, ASPCMSInfo.wfEnumTranslationCategory.wfTranslationSite)
        End If
        ' The IDs are passed on unchanged, so 0 here means no site or group. Only -1 would make
        ' gsActionCMS fall back to the current page.
        sLink = "HREF = """ & gsActionCMS(oinfo, lSiteID, lGroupID) & """"

        ' sGetFont returns attribute text for the format. An empty result leaves the description
        ' without a FONT wrapper.
        sFont = oinfo.oFormat.sGetFont(oinfo, lFormat)
        If bNewWindow Then sLink = sLink & " target=""_blank"""
        If sScript <> "" Then sLink = sLink & " " & sScript
        fs.bAppend("<A " & sLink & ">" & vbCrLf)
        If Not String.IsNullOrEmpty(sFont) Then
            fs.bAppend("<FONT " & sFont & " >")
        End If
        fs.bAppend(sDesc)
        If Not String.IsNullOrEmpty(sFont) Then
            fs.bAppend("</FONT>")
        End If
        fs.bAppend("</A>" & vbCrLf)
        ' gAddLink takes the group before the site, which matches the argument order used here.
        gAddLink(oinfo, lGroupID, lSiteID)
        Return fs.sString

    End Function

    ''' <summary>
    ''' When the search engine option is on, records a key "group_site_pagename" in colLinks for the
    ''' direct page of the target. Errors are only logged.
    ''' </summary>
    Public Shared Sub gAddLink(ByVal oinfo As ASPCMSInfo, ByVal lSiteGroupID As Integer, ByVal lSiteID As Integer)
        Dim sLink As String = ""
        Dim lStatusID As Integer
        Dim lStatusValueType As Integer
        Dim sClauseField As String
        Dim sTableName As String
        Dim sNameField As String
        Dim rs As Data.Recordset
        Dim rsCat As FastRecordset
        Dim sAddClause As String
        Dim sValue As String
        Dim sStatusValue As String
        Dim sClause As String
        If oinfo.bUseSearchEngine Then
            Try
                ' A site ID takes precedence: the group is set to 0, so the direct page row stored
                ' for that site with SiteGroupID 0 is looked up.
                If lSiteID <> 0 Then
                    lSiteGroupID = 0
                End If
                rs = Data.DataMethods.grsGetDBRecordset(oinfo.oClientInfo, "DirectCategoryName,PageName",
                    "tdCMSDirectPage", "DatabaseName=" & DataTools.gsStr2Sql(oinfo.oClientInfo.oClientProperties.sCurrentDatabase(False)) &
                     " AND SiteID=" & lSiteID & " AND SiteGroupID=" & lSiteGroupID, "", "", PublicEnums.wfEnumDataSources.wfSourceDBMaster)
                If Not rs.EOF Then
                    sValue = rs(0).sValue
                    sLink = rs(1).sValue
                    ' When the direct page names a category, the stored page name is replaced by
                    ' one read from the category's own table. The row is picked by the value of
                    ' the status that the category names.
                    If Not String.IsNullOrEmpty(sValue) Then
                        rsCat = Data.DataMethods.gfrsGetFastRecordset(oinfo.oClientInfo, "StatusID,TableName,PageNameField,StatusValueType,ClauseField,AddClause",
                            "tdCMSDirectCategories", "DirectCategoryName=" & DataTools.gsStr2Sql(sValue),
                            "", "", PublicEnums.wfEnumDataSources.wfSourceDBMaster)
                        If rsCat.EOF = False Then
                            lStatusID = rsCat(0).lValue
                            sTableName = rsCat(1).sValue
                            sNameField = rsCat(2).sValue
                            lStatusValueType = rsCat(3).lValue
                            sClauseField = rsCat(4).sValue
                            sAddClause = rsCat(5).sValue
                            ' The temporary status value is used when non-empty; otherwise the
                            ' committed one is used.
                            sStatusValue = oinfo.oCMSInfos.sProp("Temp_Status_" & lStatusID, "")
                            If String.IsNullOrEmpty(sStatusValue) Then
                                sStatusValue = oinfo.oCMSInfos.sProp("Status_" & lStatusID, "")
                            End If
                            ' Value type 0 compares the field as quoted text and type 1 as a
                            ' number converted with glCInt; for example status "12" with type 1
                            ' gives ClauseField=12.
                            Select Case lStatusValueType
                                Case 0 'Text
                                    sClauseField = sClauseField & "=" & DataTools.gsStr2Sql(sStatusValue)
                                Case 1 'Zahl
                                    sClauseField = sClauseField & "=" & DataTypeFunctions.glCInt(sStatusValue)
                            End Select

                            sClause = sAddClause
                            ' gsClauseAnd joins the category's extra clause with the status
                            ' comparison before the page name field is read from the category
                            ' table.
                            sClause = DataTools.gsClauseAnd(sClause, sClauseField)
                            sLink = Data.DataMethods.gsGetDBValue(oinfo.oClientInfo, sNameField, sTableName, sClause, "", PublicEnums.wfEnumDataSources.wfSourceDB)
                        End If
                        rsCat.Close()
                    End If
                End If
                rs.Close()
                If Not String.IsNullOrEmpty(sLink) Then
                    ' For site 5 and page Rotwein the key is "0_5_Rotwein". It is added only once,
                    ' however often the same link is rendered on the page.
                    If Not oinfo.colLinks.bItemExists(lSiteGroupID & "_" & lSiteID & "_" & sLink) Then
                        oinfo.colLinks.Add(lSiteGroupID & "_" & lSiteID & "_" & sLink, lSiteGroupID & "_" & lSiteID & "_" & sLink, -1, -1)
                    End If
                End If
            Catch ex As Exception
                ' The error is logged; no link is recorded and rendering continues.
                oinfo.oClientInfo.LogSysEvent("Fehler bei Erstellung Suchmaschinen Link" & ex.Message)
            End Try
        End If

    End Sub

    Public Shared Function gsActionCMS(ByVal oInfo As ASPCMSInfo) As String
        ' Passing -1 for both targets makes the URL point to the current site and group.
        Return gsActionCMS(oInfo, -1, -1)
    End Function

    Public Shared Function gsActionCMS(ByVal oInfo As ASPCMSInfo,
                                       ByVal lTargetSiteID As Integer,
                                       ByVal lTargetGroup As Integer) As String
        Return gsActionCMS(oInfo, lTargetSiteID, lTargetGroup, False, False)
    End Function

    Public Shared Function gsActionCMS(ByVal oInfo As ASPCMSInfo,
                                       ByVal lTargetSiteID As Integer,
                                       ByVal lTargetGroup As Integer,
                                       ByVal bSSL As Boolean) As String

        Return gsActionCMS(oInfo, lTargetSiteID, lTargetGroup, bSSL, False)
    End Function

    Public Shared Function gsActionCMS(ByVal oInfo As ASPCMSInfo,
                                       ByVal lTargetSiteID As Integer,
                                       ByVal lTargetGroup As Integer,
                                       ByVal bSSL As Boolean,
                                       ByVal bComplete As Boolean) As String
        Dim sRet As String
        Dim rs, rs2 As Data.Recordset
        Dim sPageName As String = ""
        Dim sPath As String = ""
        Dim sCategory As String = ""
        Dim sKeyValues() As String
        Dim sValues() As String
        Dim sClause As String
        Dim lCount As Integer

        ' -1 stands for the current site or group, while 0 is kept as given.
        If lTargetSiteID = -1 Then lTargetSiteID = oInfo.lSiteID
        If lTargetGroup = -1 Then lTargetGroup = oInfo.lGroupID
        ' A nonzero site ID reads tdCMSSites; otherwise the group's row in tdCMSSiteGroups
        ' supplies the same three columns.
        If lTargetSiteID <> 0 Then
            rs = Data.DataMethods.grsGetDBRecordsetCache(oInfo.oClientInfo, "SearchEngineKey,DirectCategoryName,UseSSL",
              "tdCMSSites", "SiteID=" & lTargetSiteID, "", "", PublicEnums.wfEnumDataSources.wfSourceDB)
        Else
            rs = Data.DataMethods.grsGetDBRecordsetCache(oInfo.oClientInfo, "SearchEngineKey,DirectCategoryName,UseSSL",
              "tdCMSSiteGroups", "SiteGroupID=" & lTargetGroup, "", "", PublicEnums.wfEnumDataSources.wfSourceDB)
        End If
        If Not rs.EOF Then
            sPageName = rs("SearchEngineKey").sValue
            sCategory = rs("DirectCategoryName").sValue
            ' UseSSL -1 forces HTTPS and 2 forces a plain URL. Any other value keeps the caller's
            ' bSSL.
            If rs("UseSSL").lValue = -1 Then
                bSSL = True
            ElseIf rs("UseSSL").lValue = 2 Then
                bSSL = False
            End If
        End If
        ' The search engine key must match a direct page of the current database with the same
        ' category, site and group. If none matches, page, path and category are all cleared and
        ' the URL falls back to CMS.aspx.
        If sPageName <> "" Then
            rs2 = Data.DataMethods.grsGetDBRecordsetCache(oInfo.oClientInfo, "PageName,CategoryPath,DirectCategoryName", "tdCMSDirectPage", "DatabaseName=" & DataTools.gsStr2Sql(oInfo.oClientInfo.oClientProperties.sCurrentDatabase(False)) & " AND PageName" & DataTools.gsStr2SqlClause(sPageName) & " AND DirectCategoryName" & DataTools.gsStr2SqlClause(sCategory) & " AND SiteID=" & lTargetSiteID & " AND SiteGroupID=" & lTargetGroup, "", "", PublicEnums.wfEnumDataSources.wfSourceDBMaster)
            If Not rs2.EOF Then
                sPageName = rs2("PageName").sValue
                sPath = rs2("CategoryPath").sValue
                sCategory = rs2("DirectCategoryName").sValue
            Else
                sPageName = ""
                sPath = ""
                sCategory = ""
            End If
        End If

        ' With a category and an active status link, the page name is derived from the status
        ' values instead. For example, IDs "3$!$7", values "a$!$b" and a category with StatusID 7
        ' and text type give ClauseField='b'.
        If sCategory <> "" And oInfo.sStatusLinkStatus <> "" Then
            sPageName = ""
            rs2 = Data.DataMethods.grsGetDBRecordsetCache(oInfo.oClientInfo,
                "*", "tdCMSDirectCategories", "DirectCategoryName=" &
                DataTools.gsStr2Sql(sCategory), "", "", PublicEnums.wfEnumDataSources.wfSourceDBMaster)
            If Not rs2.EOF Then
                ' The stored IDs and values use "$!$" between entries, and the two lists are read
                ' by matching position.
                sKeyValues = StringFunctions.Split(StringFunctions.Split(oInfo.sStatusLinkStatus, ";")(0), "$!$")
                sValues = StringFunctions.Split(StringFunctions.Split(oInfo.sStatusLinkValue, ";")(0), "$!$")

                ' Each matching position overwrites sPageName, so if the category's status ID
                ' occurs twice the last match wins. If none matches, the name stays "" and
                ' CMS.aspx is used.
                For lCount = 0 To sKeyValues.Length - 1
                    If rs2("StatusID").sValue = sKeyValues(lCount) Then
                        sClause = rs2("ClauseField").sValue & "="
                        ' ClauseFieldType 0 quotes the value as text; any other type converts it
                        ' with glCInt.
                        Select Case rs2("ClauseFieldType").lValue
                            Case 0 'Text
                                sClause = sClause & DataTools.gsStr2Sql(sValues(lCount))
                            Case Else 'Zahl
                                sClause = sClause & DataTypeFunctions.glCInt(sValues(lCount))
                        End Select
                        sClause = DataTools.gsClauseAnd(sClause, rs2("AddClause").sValue)
                        sPageName = Data.DataMethods.gsGetDBValue(oInfo.oClientInfo, rs2("PageNameField").sValue,
                                                                 rs2("TableName").sValue, sClause, "", PublicEnums.wfEnumDataSources.wfSourceDB)
                    End If
                Next

            End If
        End If

        ' Page "Rotwein" with path "Wein" becomes "Wein/Rotwein.aspx", and no page name gives
        ' "CMS.aspx".
        If sPageName = "" Then
            sPageName = "CMS.aspx"
        Else
            sPageName = sPageName & ".aspx"
            If sPath <> "" Then
                sPageName = sPath & "/" & sPageName
            End If
        End If

        ' The SSL root is used whenever bSSL is set, whatever bComplete says. bComplete only
        ' switches a non-SSL URL to sWebPageRootFinalComplete.
        If bSSL Then
            sRet = oInfo.sWebPageRootSSL & "/CMS/" & sPageName & "?ClientID=$1$&SiteID=$2$&GroupID=$3$$Status$$Language$$Mode$$TreeMode$$MarketingKey$"
        Else
            If Not bComplete Then
                sRet = oInfo.sWebPageRoot & "/CMS/" & sPageName & "?ClientID=$1$&SiteID=$2$&GroupID=$3$$Status$$Language$$Mode$$TreeMode$$MarketingKey$"
            Else
                sRet = oInfo.sWebPageRootFinalComplete & "/CMS/" & sPageName & "?ClientID=$1$&SiteID=$2$&GroupID=$3$$Status$$Language$$Mode$$TreeMode$$MarketingKey$"
            End If
        End If


        ' For site 5, group 0, no status link, mode "0", no tree, no marketing key and language
        ' "DE", the query becomes ClientID=<cache client ID>&SiteID=5&GroupID=0&Language=DE.
        sRet = StringFunctions.Replace(sRet, "$1$", oInfo.wfCacheClientID, True)
        sRet = StringFunctions.Replace(sRet, "$2$", lTargetSiteID, True)
        sRet = StringFunctions.Replace(sRet, "$3$", lTargetGroup, True)

        If String.IsNullOrEmpty(oInfo.sStatusLink) Then
            sRet = StringFunctions.Replace(sRet, "$Status$", "", True)
        Else
            sRet = StringFunctions.Replace(sRet, "$Status$", "&Status=" & oInfo.sStatusLink, True)
        End If
        ' An empty mode and mode "0" are treated alike and leave out the Mode parameter.
        If oInfo.sMode.Length > 0 AndAlso oInfo.sMode <> "0" Then
            sRet = StringFunctions.Replace(sRet, "$Mode$", "&Mode=" & oInfo.sMode, True)
        Else
            sRet = StringFunctions.Replace(sRet, "$Mode$", "", True)
        End If

        If Not String.IsNullOrEmpty(oInfo.sStatusTree) Then
            sRet = StringFunctions.Replace(sRet, "$TreeMode$", "&TreeMode=" & oInfo.sStatusTree, True)
        Else
            sRet = StringFunctions.Replace(sRet, "$TreeMode$", "", True)
        End If
        ' The marketing address info is combined with today's date and encrypted with the
        ' MarketingKeyAddAddress key, so the MKInfo value changes from one day to the next.
        If oInfo.lMarketingKeyID <> 0 Then
            Dim sText As String
            sText = oInfo.sMarketingAddressInfo & ";" & CStr(Date.Today)
            sText = BasicFunctions.gsEncrypt(sText, "MarketingKeyAddAddress")
            sRet = StringFunctions.Replace(sRet, "$MarketingKey$", "&MKID=" & oInfo.lMarketingKeyID & "&MKInfo=" & sText, True)
        Else
            sRet = StringFunctions.Replace(sRet, "$MarketingKey$", "", True)
        End If

        ' Language is appended in every case, so an empty language still produces "&Language=".
        sRet = StringFunctions.Replace(sRet, "$Language$", "&Language=" & oInfo.sLanguage, True)
        Return sRet

    End Function

    Public Shared Function gbImportCacheValues(ByVal oInfo As ASPCMSInfo) As Boolean
        Dim lAccountID As Integer
        Dim lAccountSubID As Integer
        ' Runs only while temp_CheckCacheValueImport is True. The flag is removed at the end even
        ' when no row exists or parsing fails, so one import is attempted per setting of the flag.
        If oInfo.oCMSInfos.bProp("temp_CheckCacheValueImport", False) Then
            lAccountID = oInfo.oCMSInfos.lProp("AccountID", 0)
            lAccountSubID = oInfo.oCMSInfos.lProp("AccountSubID", 0)
            ' The account ID fills AddressID, the sub account fills ContactID, and the cache key
            ' is the literal 'CMSConfig'.
            Dim sWhereClause As String = "AddressID=$1$ and ContactID = $2$ and CacheKey = $3$"
            sWhereClause = StringFunctions.Replace(sWhereClause, "$1$", lAccountID, True)
            sWhereClause = StringFunctions.Replace(sWhereClause, "$2$", lAccountSubID, True)
            sWhereClause = StringFunctions.Replace(sWhereClause, "$3$", "'CMSConfig'", True)
            Dim sCacheValues As String = Data.DataMethods.gsGetDBValue(oInfo.oClientInfo,
               "CacheValues", "tdCMSCacheValues", sWhereClause, "", PublicEnums.wfEnumDataSources.wfSourceDB)
            If Not String.IsNullOrEmpty(sCacheValues) Then
                Dim oXML As New Sys.Xml.XmlDocument
                Try
                    oXML.loadXML(sCacheValues)
                    Dim oNode As Sys.Xml.XmlNode = oXML.selectSingleNode("//Params")
                    Dim oItem As Sys.Xml.XmlNode
                    ' Each child of the first Params node becomes a property named after its
                    ' element. Existing properties are not overwritten, so values already set in
                    ' this session win over stored ones.
                    For Each oItem In oNode.childNodes
                        If Not oInfo.oCMSInfos.bPropExists(oItem.nodeName) Then
                            oInfo.oCMSInfos.set_Prop(oItem.nodeName, oItem.text)
                            ' Names starting with "Global_" are also copied into the session cache
                            ' under DataView/Info.
                            If StringFunctions.Left(oItem.nodeName, 7) = "Global_" Then
                                oInfo.oClientInfo.oSessionCache.gbSetValue("DataView", "Info", oItem.nodeName, oItem.text)
                            End If
                        End If
                    Next
                Catch ex As Exception

                End Try
            End If
            oInfo.oCMSInfos.gbRemoveProperty("temp_CheckCacheValueImport")
        End If
        Return True
    End Function

    Private Shared ReadOnly Property gsTranslationCategory(ByVal oInfo As ASPCMSInfo, ByVal lCategory As ASPCMSInfo.wfEnumTranslationCategory, ByVal lID As Integer) As String
        Get
            ' Integer form of the category lookup; the ID is converted with CStr and handled by
            ' the public string form.
            Return gsTranslationCategory(oInfo, lCategory, CStr(lID))
        End Get
    End Property

    Public Shared ReadOnly Property gsTranslationCategory(ByVal oInfo As ASPCMSInfo, ByVal lCategory As ASPCMSInfo.wfEnumTranslationCategory, ByVal sID As String) As String
        Get
            ' Returns the context prefix plus the ID: Item "I:", Site "S:", SiteGroup "SG:",
            ' FieldCaption "FC:"; group 4 gives "SG:4". Other categories, or context translation
            ' switched off, give "".
            If oInfo.bUseContextTranslation Then
                Select Case lCategory
                    Case ASPCMSInfo.wfEnumTranslationCategory.wfTranslationItem
                        Return "I:" & sID
                    Case ASPCMSInfo.wfEnumTranslationCategory.wfTranslationSite
                        Return "S:" & sID
                    Case ASPCMSInfo.wfEnumTranslationCategory.wfTranslationSiteGroup
                        Return "SG:" & sID
                    Case ASPCMSInfo.wfEnumTranslationCategory.wfTranslationFieldCaption
                        Return "FC:" & sID
                End Select
            End If
            Return ""
        End Get
    End Property

    Public Shared Function gsConvertInputValue(ByVal sString As String)
        Dim sRet As String
        sRet = sString
        ' Only double quotes are encoded, so 5" becomes 5&quot; and can sit inside a double-quoted
        ' HTML attribute.
        sRet = StringFunctions.Replace(sRet, """", "&quot;", True)
        Return sRet
    End Function

    Public Shared Function gsDecrypt(ByVal sPWD As String) As String
        Return XmlFunctions.gsXMLDecrypt(sPWD, "")
    End Function

    Public Shared Function gsEncrypt(ByVal sPWD As String) As String
        Return XmlFunctions.gsXMLEncrypt(sPWD, "Kennwortverschluesselung")
    End Function

    Public Shared Function gsConvert2Plain(ByVal sHTML As String) As String
        Dim bBlock, vbPlain As Boolean
        Dim fs As New FastString
        Dim sHTMLSource As String
        Dim sChar As String
        Dim lCount As Integer

        ' Entities are decoded and CDATA markers removed before tags are stripped. Otherwise
        ' "<![CDATA[" would open a tag that swallows its text up to the closing "]]>".
        sHTMLSource = StringFunctions.Replace(sHTML, "&nbsp;", " ", True)
        sHTMLSource = StringFunctions.Replace(sHTMLSource, "&quot;", """", True)
        sHTMLSource = StringFunctions.Replace(sHTMLSource, "<![CDATA[", "", True)
        sHTMLSource = StringFunctions.Replace(sHTMLSource, "]]>", "", True)

        ' Every character from "<" up to and including the next ">" is dropped, so "<b>Hi</b>
        ' there" becomes "Hi there". A stray ">" in the text is dropped too, and an unclosed "<"
        ' drops the rest.
        bBlock = True
        For lCount = 1 To StringFunctions.Len(sHTMLSource)
            sChar = StringFunctions.Mid(sHTMLSource, lCount, 1)
            If sChar = "<" Then bBlock = False
            If sChar = ">" Then bBlock = True
            vbPlain = bBlock AndAlso sChar <> ">"
            If vbPlain Then fs.bAppend(sChar)
        Next

        Return fs.sString

    End Function

    Public Shared Function gsConvert2HTML(ByVal sText As String) As String
        ' Only CRLF pairs become <BR>; other characters, including markup and a bare LF, pass
        ' through unchanged.
        Return StringFunctions.Replace(sText, vbCrLf, "<BR>", True)
    End Function

    Public Shared Function gsConvert2RealHTML(ByVal sText As String) As String
        Dim sHTML As String
        ' "&" is escaped first so the entities made by later steps are not escaped again, and line
        ' breaks go last so the inserted <BR> stays markup. "a<b" CRLF "c" becomes "a&lt;b<BR>c".
        sHTML = StringFunctions.Replace(sText, "&", "&amp;", True)
        sHTML = StringFunctions.Replace(sHTML, "<", "&lt;", True)
        sHTML = StringFunctions.Replace(sHTML, ">", "&gt;", True)
        sHTML = StringFunctions.Replace(sHTML, "'", "&apos;", True)
        sHTML = StringFunctions.Replace(sHTML, """", "&quot;", True)
        sHTML = StringFunctions.Replace(sHTML, vbCrLf, "<BR>", True)
        Return sHTML
    End Function

    Public Shared Function gsTranslateContent(ByVal oclientinfo As Data.ClientInfo, ByVal sContent As String, ByVal sLanguage As String) As String

        Dim lBegin, lEnd As Integer
        Dim sTranslated As String

        ' Replaces each $TRA$text$TRE$ pair with the translation of text in sLanguage, working
        ' left to right until no start marker remains.
        lBegin = StringFunctions.InStr(1, sContent, "$TRA$", True)

        Do While lBegin > 0
            sTranslated = ""
            ' The end marker is searched from the start of the content. In "Hallo $TRA$Welt$TRE$!"
            ' lBegin is 7 and lEnd 16, so Mid(12, 4) gives "Welt" and the result is "Hallo " plus
            ' the translation plus "!".
            lEnd = StringFunctions.InStr(1, sContent, "$TRE$", True)
            If lEnd > 0 Then
                sTranslated = Sys.Main.Dictionary.gsTranslateUserLanguage(oclientinfo, StringFunctions.Mid(sContent, lBegin + 5, lEnd - lBegin - 5), sLanguage)
                sContent = StringFunctions.Left(sContent, lBegin - 1) & sTranslated & StringFunctions.Mid(sContent, lEnd + 5)
            Else
                ' For a start marker without an end, "$" is kept and "TRA$" is dropped, so
                ' "a$TRA$b" becomes "a$b". The marker cannot be found again and the loop ends.
                sContent = StringFunctions.Left(sContent, lBegin) & StringFunctions.Mid(sContent, lBegin + 5)
            End If
            ' The search restarts at position 1 because the replacement has changed the content's
            ' length.
            lBegin = StringFunctions.InStr(1, sContent, "$TRA$", True)
        Loop

        Return sContent
    End Function

    Public Shared Function gsEvalContent(ByVal oInfo As ASPCMSInfo, ByVal sContent As String) As String
        Dim sContentBlock As String
        Dim lBegin, lEnd As Integer
        Dim oEval As New Sys.Eval.EvalFunctions
        Dim sValue, sValueB As String
        sValue = ""
        sValueB = ""
        lBegin = StringFunctions.InStr(1, sContent, "$CMSEvalStart$", True)
        Do While lBegin > 0
            sContentBlock = ""
            lEnd = StringFunctions.InStr(1, sContent, "$CMSEvalEnd$", True)
            If lEnd > 0 Then
                sValueB = StringFunctions.Mid(sContent, lBegin + "$CMSEvalStart$".Length, lEnd - lBegin - "$CMSEvalStart$".Length)
                sValue = sValueB
                ' The current culture's currency group separator is removed first, then commas
                ' become dots. With "." as the group separator, "1.000,5+2" becomes "1000.5+2" and
                ' evaluates to 1002.5.
                sValue = StringFunctions.Replace(sValue, Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator, String.Empty, True)
                sValue = StringFunctions.Replace(sValue, ",", ".", True)
                Try
                    ' The result is converted with gcCCur. On failure the error is added to
                    ' oErrors, and the block is replaced by the cleaned expression text.
                    sValue = DataTypeFunctions.gcCCur(oEval.Evaluate(sValue))
                Catch ex As Exception
                    oInfo.oClientInfo.oErrors.bAddErrObj(ex)
                End Try
                ' The replacement searches for the full marker text, so identical blocks elsewhere
                ' in the content are resolved in the same step.
                sContent = StringFunctions.Replace(sContent, "$CMSEvalStart$" & sValueB & "$CMSEvalEnd$", sValue, True)
            Else
                ' A start marker without an end is broken up as in gsTranslateContent, so the loop
                ' does not find it again.
                sContent = StringFunctions.Left(sContent, lBegin) & StringFunctions.Mid(sContent, lBegin + "$CMSEvalStart$".Length)
            End If
            lBegin = StringFunctions.InStr(1, sContent, "$CMSEvalStart$", True)
        Loop
        Return sContent
    End Function

    Public Shared Function gsFormatContent(ByVal oInfo As ASPCMSInfo, ByVal sContent As String) As String
        Dim sContentBlock As String
        Dim lBegin, lEnd As Integer
        Dim sValueB() As String
        Dim sValue As String
        Dim dtValue As Date
        Dim dFormat As DataTypeFunctions.wfEnumDateFormats
        Dim sRelDate As String
        Dim lRelQuantity, lRelNumber As Integer
        Dim lDecimals As Integer

        sRelDate = ""
        ' All number blocks are resolved before any date block.
        lBegin = StringFunctions.InStr(1, sContent, "$CMSFormatNumberStart$", True)
        Do While lBegin > 0
            sValue = ""
            lEnd = StringFunctions.InStr(1, sContent, "$CMSFormatNumberEnd$", True)
            If lEnd > 0 Then
                sContentBlock = StringFunctions.Mid(sContent, lBegin + "$CMSFormatNumberStart$".Length, lEnd - lBegin - "$CMSFormatNumberStart$".Length)
                ' A block reads "value;decimals". If the decimals part is missing, sValueB(1)
                ' throws and 2 decimals are used.
                sValueB = StringFunctions.Split(sContentBlock, ";")
                Try
                    sValue = sValueB(0)
                    lDecimals = DataTypeFunctions.glCInt(sValueB(1))
                Catch
                    lDecimals = 2
                End Try
                ' Decimals -1 is checkbox mode: "on", or a value that formats to "-1", yields "
                ' Checked ", and anything else yields "". So "-1;-1" gives " Checked " and "0;-1"
                ' gives "".
                If lDecimals = -1 Then
                    If sValue = "on" Then
                        sValue = "-1"
                    Else
                        sValue = DataTypeFunctions.gsFormatNumber(sValue, 0)
                    End If
                    If sValue = "-1" Then
                        sValue = " Checked "
                    Else
                        sValue = ""
                    End If
                Else
                    sValue = DataTypeFunctions.gsFormatNumber(sValue, lDecimals)
                End If
                sContent = StringFunctions.Replace(sContent, "$CMSFormatNumberStart$" & sContentBlock & "$CMSFormatNumberEnd$", sValue, True)
            Else
                sContent = StringFunctions.Left(sContent, lBegin) & StringFunctions.Mid(sContent, lBegin + "$CMSFormatNumberStart$".Length)
            End If
            lBegin = StringFunctions.InStr(1, sContent, "$CMSFormatNumberStart$", True)
        Loop
        lBegin = StringFunctions.InStr(1, sContent, "$CMSFormatDateStart$", True)
        Do While lBegin > 0
            sValue = ""
            lEnd = StringFunctions.InStr(1, sContent, "$CMSFormatDateEnd$", True)
            If lEnd > 0 Then
                sContentBlock = StringFunctions.Mid(sContent, lBegin + "$CMSFormatDateStart$".Length, lEnd - lBegin - "$CMSFormatDateStart$".Length)
                ' A date block reads "value;format;interval;amount". The second part, held in
                ' lRelQuantity, is the format code; the third and fourth go to DateAdd. Missing
                ' parts end the Try early and keep the defaults.
                sValueB = StringFunctions.Split(sContentBlock, ";")
                Try
                    sValue = sValueB(0)
                    lRelQuantity = DataTypeFunctions.glCInt(sValueB(1))
                    sRelDate = sValueB(2)
                    lRelNumber = DataTypeFunctions.glCInt(sValueB(3))
                Catch
                    dFormat = DataTypeFunctions.wfEnumDateFormats.wfDateStandard
                End Try
                ' An empty value means the current date and time, so a block with only a format
                ' and shift is relative to now.
                If String.IsNullOrEmpty(sValue) Then
                    dtValue = Date.Now
                Else
                    dtValue = DataTypeFunctions.gdtCDate(sValue)
                End If
                ' The shift is applied only when an interval is given; the amount comes from the
                ' fourth part.
                If Not String.IsNullOrEmpty(sRelDate) Then
                    dtValue = Sys.Tools.DataTypeFunctions.DateAdd(sRelDate, lRelNumber, dtValue)
                End If
                Try
                    ' Day and month descriptions are looked up in the visitor's language,
                    ' abbreviated when the flag is False; the year format gives the year number.
                    ' Other codes go to gsFormatDate, and any failure yields "".
                    Select Case lRelQuantity
                        Case DataTypeFunctions.wfEnumDateFormats.wfDateAbbreviatedDayDesc
                            sValue = Sys.Main.Period.gsGetDayDesc(oInfo.oClientInfo, False, 0, dtValue, oInfo.sLanguage)
                        Case DataTypeFunctions.wfEnumDateFormats.wfDateDayDesc
                            sValue = Sys.Main.Period.gsGetDayDesc(oInfo.oClientInfo, True, 0, dtValue, oInfo.sLanguage)
                        Case DataTypeFunctions.wfEnumDateFormats.wfDateAbbreviatedMonthDesc
                            sValue = Sys.Main.Period.gsGetMonthDesc(oInfo.oClientInfo, False, 0, dtValue, oInfo.sLanguage)
                        Case DataTypeFunctions.wfEnumDateFormats.wfDateMonthDesc
                            sValue = Sys.Main.Period.gsGetMonthDesc(oInfo.oClientInfo, True, 0, dtValue, oInfo.sLanguage)
                        Case DataTypeFunctions.wfEnumDateFormats.wfDateYear
                            sValue = dtValue.Year.ToString()
                        Case Else
                            dFormat = DataTypeFunctions.glCInt(lRelQuantity)
                            sValue = DataTypeFunctions.gsFormatDate(dtValue, dFormat)
                    End Select
                Catch ex As Exception
                    sValue = ""
                End Try
                sContent = StringFunctions.Replace(sContent, "$CMSFormatDateStart$" & sContentBlock & "$CMSFormatDateEnd$", sValue, True)
            Else
                sContent = StringFunctions.Left(sContent, lBegin) & StringFunctions.Mid(sContent, lBegin + "$CMSFormatDateStart$".Length)
            End If
            lBegin = StringFunctions.InStr(1, sContent, "$CMSFormatDateStart$", True)
        Loop
        Return sContent
    End Function

#Region " Statusverschlüsselung"
    Public Shared Function gsEncryptStatusValues(ByVal sHTML As String) As String
        Dim lBegin, lMiddle, lEnd, lValueEnd As Integer
        Dim sEncrypt, sValue, sStatusValue As String

        ' Encrypts the status ID between the markers together with the following VALUE attribute,
        ' and replaces both with a single encrypted VALUE attribute.
        lBegin = StringFunctions.InStr(1, sHTML, "$CMSStatusEncryptStart$", True)
        Do While lBegin > 0
            sStatusValue = ""
            lEnd = StringFunctions.InStr(1, sHTML, "$CMSStatusEncryptEnd$", True)
            If lEnd > 0 Then
                ' VALUE= is searched after the end marker. If VALUE= or the closing quote followed
                ' by a space is missing, the loop stops and the remaining markers stay in the
                ' HTML.
                lMiddle = StringFunctions.InStr(lEnd, sHTML, "VALUE=", True)
                If lMiddle = 0 Then Exit Do

                lValueEnd = StringFunctions.InStr(lMiddle + 1, sHTML, """ ", True)
                If lValueEnd = 0 Then Exit Do

                ' For '$CMSStatusEncryptStart$12$CMSStatusEncryptEnd$ VALUE="on" ' the status is
                ' "12" and the value "on". "12;on" is encrypted, trimmed like the status link, and
                ' written back as VALUE="<encrypted>".
                sStatusValue = StringFunctions.Mid(sHTML, lMiddle + "VALUE=".Length + 1, lValueEnd - lMiddle - "VALUE=".Length - 1)
                sValue = StringFunctions.Mid(sHTML, lBegin + "$CMSStatusEncryptStart$".Length, lEnd - lBegin - "$CMSStatusEncryptStart$".Length)
                sEncrypt = XmlFunctions.gsXMLEncrypt(sValue & ";" & sStatusValue, "Statuskodierung")
                sEncrypt = StringFunctions.Mid(sEncrypt, 8, StringFunctions.Len(sEncrypt) - 15)
                sEncrypt = "VALUE=""" & sEncrypt & """"
                ' The search text rebuilds the markers, one space and the quoted value, so markers
                ' and original value are replaced together.
                sHTML = StringFunctions.Replace(sHTML, "$CMSStatusEncryptStart$" & sValue & "$CMSStatusEncryptEnd$" & " VALUE=""" & sStatusValue & """", sEncrypt, True)
            Else
                sHTML = StringFunctions.Left(sHTML, lBegin) & StringFunctions.Mid(sHTML, lBegin + "$CMSStatusEncryptEnd$".Length)
            End If
            lBegin = StringFunctions.InStr(1, sHTML, "$CMSStatusEncryptStart$", True)
        Loop
        Return sHTML

    End Function
#End Region

#Region "Berechtigung prüfen"
    ''' <summary>
    ''' Prüft, ob Berechtigung für einen Records vorliegt
    ''' </summary>
    ''' <param name="oInfo">Aktuelles ASPCMSInfo-Objekt</param>
    ''' <param name="lRecordID">ID des Datensatzes</param>
    ''' <param name="lRecordType">EntityID des Datensatzes</param>
    ''' <param name="lRights">Geforderte Permission</param>
    ''' <returns>Berechtigung wird für gegeben angesehen (True) oder nicht (False)</returns>
    Public Shared Function gbCheckPermission(ByVal oInfo As ASPCMSInfo, ByVal lRecordID As Integer, ByVal lRecordType As Integer, Optional ByVal lRights As Permission.wfEmumCMSRights = Permission.wfEmumCMSRights.wfCMSReadPermission) As Boolean
        Dim lAccountID As Integer
        Dim lAccountType As Integer
        Dim sCacheEntity As String
        Dim sPermittedGroups As String

        lAccountID = oInfo.oCMSInfos.lProp("AccountID", 0)
        lAccountType = oInfo.oCMSInfos.lProp("AccountType", 0)

        ' The record type is mapped to its cache entity name. That name, the record ID, the
        ' account's permission groups from oCMSInfos and the requested right (read by default) go
        ' to Permission.bCheckPermission.
        sCacheEntity = oInfo.sCacheEntity(lRecordType)

        sPermittedGroups = oInfo.oCMSInfos.sProp("AccountPermissionGroups", "")

        Return Permission.bCheckPermission(oInfo.oClientInfo, sCacheEntity, lRecordID, sPermittedGroups, lRights)

    End Function
#End Region

#Region "Restricted Committent"

    Public Shared Function gsClearPermission(ByVal oinfo As ASPCMSInfo, ByVal lSiteTypeClassID As Integer, ByVal sHTML As String, Optional ByVal bReadOnly As Boolean = True, Optional ByVal bNew As Boolean = True, Optional ByVal bChange As Boolean = True) As String
        Dim rsSiteTypeClasses As Data.Recordset = oinfo.rsCacheInternalName(lSiteTypeClassID)
        Dim lStart, lEnd As Integer

        ' Rewinds first, because the recordset returned for the class may already have been read
        ' to its end by an earlier call.
        rsSiteTypeClasses.MoveFirst()
        Do While Not rsSiteTypeClasses.EOF
            ' Removing the New markers keeps the content between them; this happens when bNew or
            ' bReadOnly is set. The Change markers follow the same rule with bChange.
            If bNew Or bReadOnly Then
                sHTML = StringFunctions.Replace(sHTML, oinfo.wfCommentPermissionNewStart(rsSiteTypeClasses.Fields("InternalName").sValue), "", True)
                sHTML = StringFunctions.Replace(sHTML, oinfo.wfCommentPermissionNewEnd(rsSiteTypeClasses.Fields("InternalName").sValue), "", True)
            End If
            If bChange Or bReadOnly Then
                sHTML = StringFunctions.Replace(sHTML, oinfo.wfCommentPermissionChangeStart(rsSiteTypeClasses.Fields("InternalName").sValue), "", True)
                sHTML = StringFunctions.Replace(sHTML, oinfo.wfCommentPermissionChangeEnd(rsSiteTypeClasses.Fields("InternalName").sValue), "", True)
            End If
            ' In read-only mode the read-only block of each class name is cut out together with
            ' both markers. With start 10, end 40 and a 20-character end marker, 50 characters
            ' from position 10 are removed, along with every identical copy.
            If bReadOnly Then

                lStart = StringFunctions.InStr(-1, sHTML, oinfo.wfCommentPermissionReadOnlyStart(rsSiteTypeClasses.Fields("InternalName").sValue), True)
                If lStart > 0 Then
                    lEnd = StringFunctions.InStr(-1, sHTML, oinfo.wfCommentPermissionReadOnlyEnd(rsSiteTypeClasses.Fields("InternalName").sValue), True)
                    sHTML = StringFunctions.Replace(sHTML, StringFunctions.Mid(sHTML, lStart, lEnd - lStart + StringFunctions.Len(oinfo.wfCommentPermissionReadOnlyEnd(rsSiteTypeClasses.Fields("InternalName").sValue))), "", True)
                End If

            End If
            rsSiteTypeClasses.MoveNext()
        Loop

        Return sHTML
    End Function

#End Region

#Region " Layout Functions"
    Public Shared Sub gGetTRInfo(ByRef sLayout As String, ByRef sTRStart As String, ByRef sTREnd As String)
        Dim lCount As Integer
        Dim sRest As String

        ' The opening "<TR ...>" tag is moved into sTRStart. Without "<TR", sTRStart keeps its
        ' incoming value and sLayout is unchanged, since Mid starts at 1.
        lCount = StringFunctions.InStr(0, sLayout, "<TR", True)
        If lCount > 0 Then
            lCount = StringFunctions.InStr(lCount, sLayout, ">", True)
            sTRStart = StringFunctions.Left(sLayout, lCount)
        End If
        sLayout = StringFunctions.Mid(sLayout, lCount + 1)

        lCount = StringFunctions.InStr(0, sLayout, "</TR>", True)
        ' Walks forward to the last "</TR>", so nested or repeated rows keep their own closing
        ' tags.
        Do While StringFunctions.InStr(lCount + 1, sLayout, "</TR>", True) > 0
            lCount = StringFunctions.InStr(lCount + 1, sLayout, "</TR>", True)
        Loop

        sTREnd = StringFunctions.Mid(sLayout, lCount, 5)
        sRest = StringFunctions.Mid(sLayout, lCount + 5)

        ' "<TR class=a><TD>x</TD></TR>" leaves sTRStart "<TR class=a>", sTREnd "</TR>" and sLayout
        ' "<TD>x</TD>".
        sLayout = StringFunctions.Left(sLayout, lCount - 1) & sRest

    End Sub

#End Region

    Public Shared Function gsGetBrowserLanguage(ByVal oInfo As ASPCMSInfo) As String
        Dim sLanguage As String = String.Empty
        Dim sLang As String
        If Not oInfo.oRequest Is Nothing Then
            If Not oInfo.oRequest.UserLanguages Is Nothing Then
                For Each sLang In oInfo.oRequest.UserLanguages
                    If Not sLang Is Nothing Then
                        If sLang.Length > 0 Then
                            ' Only the first two letters are used, so "de-DE" looks up "de". The
                            ' first entry whose culture exists in tdUserLanguages wins; with no
                            ' request, no header or no match the result is "".
                            sLang = StringFunctions.Left(sLang, 2)
                            sLanguage = DataMethods.gsGetDBValue(oInfo.oClientInfo, "LanguageID", "tdUserLanguages", "CultureName=" & DataTools.gsStr2Sql(sLang), "", PublicEnums.wfEnumDataSources.wfSourceDB)
                            If sLanguage.Length > 0 Then
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
        End If

        Return sLanguage
    End Function

    ''' <summary>
    ''' Erzeugt, falls erforderlich, ein globales ClientInfo-Objekt für den Zugriff
    ''' auf die im globalen Prinzip in der ERP gespeicherten Baugruppen-Informationen
    ''' </summary>
    ''' <param name="oClientInfo">ClientInfo-Objekt (können sich über Aufrufe ändern!!)</param>
    ''' <param name="sApp">Name der Baugruppe</param>
    ''' <returns>
    ''' True = ClientInfo-Objekt ist im Globalen Prinzip initialisiert
    ''' False = Fehler bei der Initialisierung des ClientInfo-Objektes
    ''' </returns>
    ''' <remarks>
    ''' Die Funktion stellt nur sicher, das vorhandene Objekte initialisiert werden.
    ''' </remarks>
    Public Shared Function gbGetGlobalClientInfo(ByRef oClientInfo As Data.ClientInfo, ByVal sApp As String) As Boolean
        ' Creates the object only when it is Nothing. Because the parameter is ByRef, the caller's
        ' variable receives the new object. An existing object is returned untouched, and False
        ' comes only when creation yields Nothing.
        If oClientInfo Is Nothing Then
            oClientInfo = Data.ClientInfoMethods.goCreateClientInfo("WebShop", StringFunctions.gsEncryptString("web"), sApp)
            If oClientInfo Is Nothing Then Return False
            Data.ClientLogin.gbInitLogin(oClientInfo)
        End If
        Return True
    End Function

#Region "Suchmaschinenlinks ersetzen"

    Public Shared Function gbCreateRobotIndexing(ByVal oClientInfo As Data.ClientInfo) As Boolean
        Dim bWritePermission As Boolean = True
        Dim rs As FastRecordset
        Dim oProp As New Tools.DynamicObject
        ' Collects every UrlRewriting_ property of CMS 1 into a DynamicObject; the write steps
        ' below read their switches and IDs from it.
        rs = DataMethods.gfrsGetFastRecordset(oClientInfo, "PropertyName,PropertyValue", "tdCMSGeneralProperties", "CMSID=1 AND PropertyName LIKE " & DataTools.gsStr2Sql("UrlRewriting_%"), "", "", PublicEnums.wfEnumDataSources.wfSourceDB)
        Do While rs.EOF = False
            oProp.set_Prop(rs(0).sValue, rs(1).sValue)
            rs.MoveNext()
        Loop
        rs.Close()
        ' The portal folder name of the current database comes from the master table and overrides
        ' any UrlRewriting_Portalfolder property read above.
        oProp.set_Prop("UrlRewriting_Portalfolder", DataMethods.gsGetDBValue(oClientInfo, "Name", "tdCMSDirectPageDatabases", "DatabaseName=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False)), "", PublicEnums.wfEnumDataSources.wfSourceDBMaster))
        Dim sPortalFolder As String = oProp.sProp("UrlRewriting_Portalfolder", "")
        If String.IsNullOrEmpty(sPortalFolder) Then
            oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Portalverzeichnis darf nicht leer sein!"))
            Return False
        End If
        ' Both names are refused because the folder under /CMS/ with that name is deleted and
        ' rebuilt below.
        If sPortalFolder = "MBM" OrElse sPortalFolder = "Scripts" Then
            oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Portalverzeichnis nicht erlaubt!"))
            Return False
        End If
        Dim sIndexPath As String = oClientInfo.sAppPath & "/CMS/" & sPortalFolder & "/"

        ' Files are written only for the in-house application. Without write permission the
        ' database steps for products and texts still run.
        If Data.SysOptions.bInhouse(oClientInfo.sAppName) = False Then bWritePermission = False

        If bWritePermission Then
            Try
                ' An existing folder is deleted recursively and recreated, so old placeholder
                ' files disappear. A failed delete or create turns off writing for all remaining
                ' steps.
                If FileObjects.FileSystem.FolderExists(sIndexPath) Then
                    If FileObjects.FileSystem.gbDeleteFolder(sIndexPath, True) = False Then
                        bWritePermission = False
                    End If
                End If
                FileObjects.FileSystem.CreateFolder(sIndexPath)
            Catch ex As Exception
                bWritePermission = False
            End Try
        End If

        ' Order matters: products and texts refresh their tdCMSDirectPage rows before the index
        ' file reads all rows, and the base step reads only rows without CategoryType. The first
        ' failing step returns False and skips the rest.
        If mbWriteUrlRewritingBase(oClientInfo, sIndexPath, oProp, bWritePermission) = False Then Return False
        If mbWriteUrlRewritingProducts(oClientInfo, sIndexPath, oProp, bWritePermission) = False Then Return False
        If mbWriteUrlRewritingCMSTexts(oClientInfo, sIndexPath, oProp, bWritePermission) = False Then Return False
        If mbWriteUrlRewritingIndexFile(oClientInfo, sIndexPath, sPortalFolder, oProp, bWritePermission) = False Then Return False
        If bWritePermission = True Then
            ' robots.txt files are written only when file writing stayed allowed through the
            ' folder rebuild.
            If mbWriteRobotFile(oClientInfo) = False Then Return False
        End If
        oProp.gbClear()
        Return True
    End Function

    Public Shared Function grsGetUrlRewritingIndexes(ByVal oClientInfo As Data.ClientInfo) As Data.Recordset
        Dim rs As New Data.Recordset
        Dim sUrl As String = String.Empty
        Dim sPortalFolder As String

        sPortalFolder = DataMethods.gsGetDBValue(oClientInfo, "Name", "tdCMSDirectPageDatabases", "DatabaseName=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False)), "", PublicEnums.wfEnumDataSources.wfSourceDBMaster)
        If String.IsNullOrEmpty(sPortalFolder) Then
            ' Without a portal folder for the database, an empty new Recordset is returned.
            Return rs
        End If
        Dim sFolder As String
        sFolder = Data.SysOptions.sWebRootName(False, oClientInfo.sAppName)

        rs = Data.DataMethods.grsGetDBRecordset(oClientInfo, "PageName,CategoryPath,'' AS Url", "tdCMSDirectPage", "DatabaseName=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False)), "", "", PublicEnums.wfEnumDataSources.wfSourceDBMaster)
        Do While rs.EOF = False
            If String.IsNullOrEmpty(rs(1).sValue) = False Then
                ' Web root "shop", folder "Portal", path "Wein" and page "Rotwein" give
                ' "shop/CMS/Portal/Wein/Rotwein.aspx"; without a path the segment is left out.
                sUrl = sFolder & "/CMS/" & sPortalFolder & "/" & rs(1).sValue & "/" & rs(0).sValue & ".aspx"
            Else
                sUrl = sFolder & "/CMS/" & sPortalFolder & "/" & rs(0).sValue & ".aspx"
            End If
            rs(2).Value = sUrl
            rs.MoveNext()
        Loop
        ' Rewinds so that the caller reads from the first row after the Url column was filled.
        rs.MoveFirst()
        Return rs
    End Function

    Private Shared Function mbWriteUrlRewritingIndexFile(ByVal oClientInfo As Data.ClientInfo, ByVal sIndexPath As String, ByVal sPortalName As String, ByVal oProp As Tools.DynamicObject, ByVal bWritePermission As Boolean) As Boolean
        If bWritePermission Then
            Try
                Dim rs As Data.Recordset = grsGetUrlRewritingIndexes(oClientInfo)
                ' Writes one anchor per direct page, showing the page name and linking to the
                ' computed Url, inside a single table cell.
                Dim fw As FileObjects.FileWriter = FileObjects.FileSystem.CreateTextFileUnicode(sIndexPath & "Index.html", True)
                fw.WriteLine("<html><head></head><body><table><tr><td>")
                Do While rs.EOF = False
                    fw.WriteLine("<a href=""" & rs(2).sValue & """>" & rs(0).sValue & "</a>")
                    fw.WriteLine("<br>")
                    rs.MoveNext()
                Loop
                rs.Close()
                fw.WriteLine("</td></tr></table></body></html>")
                fw.Close()
            Catch ex As Exception
                ' The error is added to oErrors and logged, and False stops gbCreateRobotIndexing
                ' before the robots files.
                oClientInfo.oErrors.bAdd(ex.Message)
                oClientInfo.LogSysEvent(ex.Message)
                Return False
            End Try
        End If
        Return True
    End Function

    Private Shared Function mbWriteUrlRewritingCMSTexts(ByVal oClientInfo As Data.ClientInfo, ByVal sIndexPath As String, ByVal oProp As Tools.DynamicObject, ByVal bWritePermission As Boolean) As Boolean
        Dim sClause As String = "tdCMSDirectPage.DatabaseName=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False))
        sClause = DataTools.gsClauseAnd(sClause, "CategoryType=" & DataTools.gsStr2Sql("CMSTexts"))
        ' Old CMSTexts rows are removed before the rebuild. Info values go first, because their
        ' delete joins on the page rows that the second delete removes.
        Data.DataMethods2.glDBDelete(oClientInfo, "tdCMSDirectPageInfoValues FROM tdCMSDirectPageInfoValues INNER JOIN tdCMSDirectPage ON tdCMSDirectPage.PageName=tdCMSDirectPageInfoValues.PageName AND tdCMSDirectPage.DatabaseName=tdCMSDirectPageInfoValues.DatabaseName", sClause, PublicEnums.wfEnumDataSources.wfSourceDBMaster)
        Data.DataMethods2.glDBDelete(oClientInfo, "tdCMSDirectPage", sClause, PublicEnums.wfEnumDataSources.wfSourceDBMaster)
        ' Generation runs only when UrlRewriting_CMSTexts is -1. The rows are deleted either way,
        ' so turning the option off clears the text pages.
        If oProp.lProp("UrlRewriting_CMSTexts", 0) = -1 Then
            Dim sTextDesc As String = String.Empty
            ' Option 2 names pages after DirectCallName; 1 and any other value use TextDesc.
            Select Case oProp.lProp("UrlRewriting_CMSTextDesc", 0)
                Case 1
                    sTextDesc = "t.TextDesc"
                Case 2
                    sTextDesc = "t.DirectCallName"
                Case Else
                    sTextDesc = "t.TextDesc"
            End Select
            Dim lSiteID As Integer = oProp.lProp("UrlRewriting_CMSTextSiteID", 0)
            Dim lSiteGroupID As Integer = oProp.lProp("UrlRewriting_CMSTextSiteGroupID", 0)
            Dim bUseGroup As Boolean = oProp.bProp("UrlRewriting_CMSTextUseGroup", False)
            ' A target site or group is required; without one, no text pages are created.
            If lSiteID <> 0 OrElse lSiteGroupID <> 0 Then
                Try
                    Dim iStatusIDTextID As Integer = oProp.lProp("UrlRewriting_StatusIDCMSTextID", 0)
                    Dim sPageName As String = String.Empty
                    Dim rs As FastRecordset = Data.DataMethods.gfrsGetFastRecordset(oClientInfo, sTextDesc & ",t.TextID,t.TextDesc,TextGroupDesc", "tdCMSTexts t LEFT JOIN tdCMSTextGroups tg ON t.TextGroup=tg.TextGroupID", "", "", "", PublicEnums.wfEnumDataSources.wfSourceDB)
                    Do While rs.EOF = False
                        ' An empty name column falls back to TextDesc. The name is cleaned and cut
                        ' to 50 characters, so two texts differing only in removed characters, or
                        ' after character 50, share one page.
                        sPageName = rs(0).sValue
                        If String.IsNullOrEmpty(sPageName) Then
                            sPageName = rs(2).sValue
                        End If
                        sPageName = msGetCleanName(sPageName)
                        sPageName = StringFunctions.Left(sPageName, 50)

                        If bWritePermission Then
                            Dim fw As FileObjects.FileWriter = Nothing
                            ' With bUseGroup and a group description, the placeholder goes into a
                            ' subfolder named after the cleaned group; otherwise it goes into the
                            ' portal folder itself.
                            If bUseGroup AndAlso String.IsNullOrEmpty(rs(3).sValue) = False Then
                                rs(3).Value = msGetCleanName(rs(3).sValue)
                                If FileObjects.FileSystem.FolderExists(sIndexPath & rs(3).sValue & "/") = False Then
                                    FileObjects.FileSystem.CreateFolder(sIndexPath & rs(3).sValue & "/")
                                End If
                                fw = FileObjects.FileSystem.CreateTextFileUnicode(sIndexPath & rs(3).sValue & "/" & sPageName & ".aspx", True)
                            Else
                                fw = FileObjects.FileSystem.CreateTextFileUnicode(sIndexPath & sPageName & ".aspx", True)
                            End If
                            fw.Close()
                        End If

                        ' A row is inserted only for a name not yet stored for this database, so
                        ' the first text with a shared name keeps the page.
                        If Data.DataMethods.gbDBExists(oClientInfo, "PageName", "tdCMSDirectPage", "PageName=" & DataTools.gsStr2Sql(sPageName) & " AND DatabaseName=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False)), PublicEnums.wfEnumDataSources.wfSourceDBMaster) = False Then
                            Dim sSql As String = "INSERT tdCMSDirectPage(PageName,CategoryPath,SiteID,SiteGroupID,DatabaseName,CategoryType)VALUES($01,$06,$03,$04,$02,$05)"
                            sSql = StringFunctions.Replace(sSql, "$01", DataTools.gsStr2Sql(sPageName), True)
                            sSql = StringFunctions.Replace(sSql, "$02", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False)), True)
                            sSql = StringFunctions.Replace(sSql, "$03", lSiteID, True)
                            sSql = StringFunctions.Replace(sSql, "$04", lSiteGroupID, True)
                            sSql = StringFunctions.Replace(sSql, "$05", DataTools.gsStr2Sql("CMSTexts"), True)
                            ' CategoryPath holds the cleaned group description when bUseGroup is
                            ' set, otherwise NULL.
                            If bUseGroup Then
                                sSql = StringFunctions.Replace(sSql, "$06", DataTools.gsStr2Sql(rs(3).sValue), True)
                            Else
                                sSql = StringFunctions.Replace(sSql, "$06", "NULL", True)
                            End If
                            ' Exactly one affected row is expected. Anything else throws; the
                            ' error is caught below and reported, and False is returned, while
                            ' rows inserted so far remain.
                            If Data.DataMethods2.glDBExecute(oClientInfo, sSql, PublicEnums.wfEnumDataSources.wfSourceDBMaster) <> 1 Then
                                Throw New Exception("Fehler beim Aktualisieren des Datensatzes: " & StringFunctions.vbCrLf() & sSql)
                            End If
                            ' The info value Status_<status ID> holds the TextID, so each page row
                            ' carries the status value that identifies its text.
                            If iStatusIDTextID <> 0 Then
                                sSql = "INSERT tdCMSDirectPageInfoValues(PageName,InfoName,InfoValue,DatabaseName)VALUES($01,$02,$04,$03)"
                                sSql = StringFunctions.Replace(sSql, "$01", DataTools.gsStr2Sql(sPageName), True)
                                sSql = StringFunctions.Replace(sSql, "$02", DataTools.gsStr2Sql("Status_" & iStatusIDTextID), True)
                                sSql = StringFunctions.Replace(sSql, "$03", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False)), True)
                                sSql = StringFunctions.Replace(sSql, "$04", DataTools.gsStr2Sql(rs(1).sValue), True)
                                If Data.DataMethods2.glDBExecute(oClientInfo, sSql, PublicEnums.wfEnumDataSources.wfSourceDBMaster) <> 1 Then
                                    Throw New Exception("Fehler beim Aktualisieren des Datensatzes: " & StringFunctions.vbCrLf() & sSql)
                                End If
                            End If
                        End If
                        rs.MoveNext()
                    Loop
                    rs.Close()
                Catch ex As Exception
                    oClientInfo.oErrors.bAdd(ex.Message)
                    oClientInfo.LogSysEvent(ex.Message)
                    Return False
                End Try
            End If
        End If
        Return True
    End Function

    Private Shared Function mbWriteUrlRewritingProducts(ByVal oClientInfo As Data.ClientInfo, ByVal sIndexPath As String, ByVal oProp As Tools.DynamicObject, ByVal bWritePermission As Boolean) As Boolean
        Dim sClause As String = "tdCMSDirectPage.DatabaseName=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False))
        sClause = DataTools.gsClauseAnd(sClause, "CategoryType=" & DataTools.gsStr2Sql("Products"))
        ' Removes earlier Products rows in the same order as for texts, info values before pages,
        ' so every product page is rebuilt from the current product data.
        Data.DataMethods2.glDBDelete(oClientInfo, "tdCMSDirectPageInfoValues FROM tdCMSDirectPageInfoValues INNER JOIN tdCMSDirectPage ON tdCMSDirectPage.PageName=tdCMSDirectPageInfoValues.PageName AND tdCMSDirectPage.DatabaseName=tdCMSDirectPageInfoValues.DatabaseName", sClause, PublicEnums.wfEnumDataSources.wfSourceDBMaster)
        Data.DataMethods2.glDBDelete(oClientInfo, "tdCMSDirectPage", sClause, PublicEnums.wfEnumDataSources.wfSourceDBMaster)
        ' Generation runs only when UrlRewriting_ProductID is -1; the rows above are deleted
        ' regardless.
        If oProp.lProp("UrlRewriting_ProductID", 0) = -1 Then
            Dim sProductDesc As String = String.Empty
            ' Option 1 uses Matchcode, 2 Name1, 3 WebDescription and 4 DirectCallName, with
            ' Matchcode as the default.
            Select Case oProp.lProp("UrlRewriting_ProductDesc", 0)
                Case 1
                    sProductDesc = "p.Matchcode"
                Case 2
                    sProductDesc = "p.Name1"
                Case 3
                    sProductDesc = "wp.WebDescription"
                Case 4
                    sProductDesc = "wp.DirectCallName"
                Case Else
                    sProductDesc = "p.Matchcode"
            End Select
            Dim lSiteID As Integer = oProp.lProp("UrlRewriting_SiteID", 0)
            Dim lSiteGroupID As Integer = oProp.lProp("UrlRewriting_SiteGroupID", 0)
            Dim bProductsUseGroup As Boolean = oProp.bProp("UrlRewriting_ProductsUseGroup", False)
            If lSiteID <> 0 OrElse lSiteGroupID <> 0 Then
                Try
                    Dim iStatusIDProductID As Integer = oProp.lProp("UrlRewriting_StatusIDProductID", 0)
                    Dim sPageName As String = String.Empty
                    ' The inner join limits pages to products present in tdWebShopProducts. The
                    ' product group is joined by name and may be missing.
                    Dim rs As FastRecordset = Data.DataMethods.gfrsGetFastRecordset(oClientInfo, sProductDesc & ",p.ProductID,p.Matchcode,pg.ProductGroupDesc", "tdProducts p INNER JOIN tdWebShopProducts wp ON wp.ProductID=p.ProductID LEFT JOIN tdProductGroups pg ON p.ProductGroup=pg.ProductGroupName", "", "", "", PublicEnums.wfEnumDataSources.wfSourceDB)
                    Do While rs.EOF = False
                        sPageName = rs(0).sValue
                        ' An empty name column falls back to Matchcode, then the name is cleaned
                        ' and cut to 50 characters as for texts.
                        If String.IsNullOrEmpty(sPageName) Then sPageName = rs(2).sValue
                        sPageName = msGetCleanName(sPageName)
                        sPageName = StringFunctions.Left(sPageName, 50)

                        If bWritePermission Then
                            Dim fw As FileObjects.FileWriter = Nothing
                            ' Group subfolders are used only with UrlRewriting_ProductsUseGroup
                            ' and a non-empty group description.
                            If bProductsUseGroup AndAlso String.IsNullOrEmpty(rs(3).sValue) = False Then
                                rs(3).Value = msGetCleanName(rs(3).sValue)
                                If FileObjects.FileSystem.FolderExists(sIndexPath & rs(3).sValue & "/") = False Then
                                    FileObjects.FileSystem.CreateFolder(sIndexPath & rs(3).sValue & "/")
                                End If
                                fw = FileObjects.FileSystem.CreateTextFileUnicode(sIndexPath & rs(3).sValue & "/" & sPageName & ".aspx", True)
                            Else
                                fw = FileObjects.FileSystem.CreateTextFileUnicode(sIndexPath & sPageName & ".aspx", True)
                            End If
                            fw.Close()
                        End If

                        ' Duplicates after cleaning are skipped, so only the first product with a
                        ' given page name gets a row.
                        If Data.DataMethods.gbDBExists(oClientInfo, "PageName", "tdCMSDirectPage", "PageName=" & DataTools.gsStr2Sql(sPageName) & " AND DatabaseName=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False)), PublicEnums.wfEnumDataSources.wfSourceDBMaster) = False Then
                            Dim sSql As String = "INSERT tdCMSDirectPage(PageName,CategoryPath,SiteID,SiteGroupID,DatabaseName,CategoryType)VALUES($01,$06,$03,$04,$02,$05)"
                            sSql = StringFunctions.Replace(sSql, "$01", DataTools.gsStr2Sql(sPageName), True)
                            sSql = StringFunctions.Replace(sSql, "$02", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False)), True)
                            sSql = StringFunctions.Replace(sSql, "$03", lSiteID, True)
                            sSql = StringFunctions.Replace(sSql, "$04", lSiteGroupID, True)
                            sSql = StringFunctions.Replace(sSql, "$05", DataTools.gsStr2Sql("Products"), True)
                            If bProductsUseGroup Then
                                sSql = StringFunctions.Replace(sSql, "$06", DataTools.gsStr2Sql(rs(3).sValue), True)
                            Else
                                sSql = StringFunctions.Replace(sSql, "$06", "NULL", True)
                            End If
                            If Data.DataMethods2.glDBExecute(oClientInfo, sSql, PublicEnums.wfEnumDataSources.wfSourceDBMaster) <> 1 Then
                                Throw New Exception("Fehler beim Aktualisieren des Datensatzes: " & StringFunctions.vbCrLf() & sSql)
                            End If
                            ' When a status is configured, the page's info value Status_<ID> holds
                            ' the ProductID.
                            If iStatusIDProductID <> 0 Then
                                sSql = "INSERT tdCMSDirectPageInfoValues(PageName,InfoName,InfoValue,DatabaseName)VALUES($01,$02,$04,$03)"
                                sSql = StringFunctions.Replace(sSql, "$01", DataTools.gsStr2Sql(sPageName), True)
                                sSql = StringFunctions.Replace(sSql, "$02", DataTools.gsStr2Sql("Status_" & iStatusIDProductID), True)
                                sSql = StringFunctions.Replace(sSql, "$03", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False)), True)
                                sSql = StringFunctions.Replace(sSql, "$04", DataTools.gsStr2Sql(rs(1).sValue), True)
                                If Data.DataMethods2.glDBExecute(oClientInfo, sSql, PublicEnums.wfEnumDataSources.wfSourceDBMaster) <> 1 Then
                                    Throw New Exception("Fehler beim Aktualisieren des Datensatzes: " & StringFunctions.vbCrLf() & sSql)
                                End If
                            End If
                        End If
                        rs.MoveNext()
                    Loop
                    rs.Close()
                Catch ex As Exception
                    oClientInfo.oErrors.bAdd(ex.Message)
                    oClientInfo.LogSysEvent(ex.Message)
                    Return False
                End Try
            End If
        End If
        Return True
    End Function

    Private Shared Function mbWriteUrlRewritingBase(ByVal oClientInfo As Data.ClientInfo, ByVal sIndexPath As String, ByVal oProp As Tools.DynamicObject, ByVal bWritePermission As Boolean) As Boolean
        If bWritePermission Then
            Try
                ' Reads the pages not created by the product or text steps (CategoryType NULL) and
                ' writes an empty .aspx for each under its cleaned category path.
                Dim rs As FastRecordset = Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "PageName,CategoryPath", "tdCMSDirectPage", "DatabaseName=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False)) & " AND CategoryType IS NULL", "", "", PublicEnums.wfEnumDataSources.wfSourceDBMaster)
                Do While rs.EOF = False
                    If String.IsNullOrEmpty(rs(1).sValue) = False Then
                        ' The cleaned path is stored only in the in-memory row and used for both
                        ' the folder and the file path.
                        rs(1).Value = msGetCleanName(rs(1).sValue)
                        If FileObjects.FileSystem.FolderExists(sIndexPath & rs(1).sValue & "/") = False Then
                            FileObjects.FileSystem.CreateFolder(sIndexPath & rs(1).sValue & "/")
                        End If
                    End If
                    Dim fw As FileObjects.FileWriter = FileObjects.FileSystem.CreateTextFileUnicode(sIndexPath & rs(1).sValue & "/" & rs(0).sValue & ".aspx", True)
                    fw.Close()
                    rs.MoveNext()
                Loop
                rs.Close()
            Catch ex As Exception
                oClientInfo.oErrors.bAdd(ex.Message)
                oClientInfo.LogSysEvent(ex.Message)
                Return False
            End Try
        End If
        Return True
    End Function

    Private Shared Function msGetCleanName(ByVal sName As String) As String
        ' Removes brackets, quotes, spaces, commas, dots, path and wildcard characters, "&" and
        ' "_", then trims. "Rot-Wein (0,75 l)" becomes "Rot-Wein075l"; hyphens stay.
        sName = StringFunctions.Replace(sName, "(", String.Empty, True)
        sName = StringFunctions.Replace(sName, ")", String.Empty, True)
        sName = StringFunctions.Replace(sName, """", String.Empty, True)
        sName = StringFunctions.Replace(sName, " ", String.Empty, True)
        sName = StringFunctions.Replace(sName, ",", String.Empty, True)
        sName = StringFunctions.Replace(sName, ".", String.Empty, True)
        sName = StringFunctions.Replace(sName, "*", String.Empty, True)
        sName = StringFunctions.Replace(sName, "/", String.Empty, True)
        sName = StringFunctions.Replace(sName, "\", String.Empty, True)
        sName = StringFunctions.Replace(sName, ":", String.Empty, True)
        sName = StringFunctions.Replace(sName, "?", String.Empty, True)
        sName = StringFunctions.Replace(sName, "|", String.Empty, True)
        sName = StringFunctions.Replace(sName, "<", String.Empty, True)
        sName = StringFunctions.Replace(sName, ">", String.Empty, True)
        sName = StringFunctions.Replace(sName, "&", String.Empty, True)
        sName = StringFunctions.Replace(sName, "_", String.Empty, True)
        Return StringFunctions.Trim(sName)
    End Function

    Private Shared Function mbWriteRobotFile(ByVal oClientInfo As Data.ClientInfo) As Boolean
        Dim sRobot As New Tools.FastString
        Dim sRobotCMS As New Tools.FastString
        Dim fw As FileObjects.FileWriter = Nothing

        ' Root rules block several application folders for all agents and shut out EmailCollector
        ' entirely.
        sRobot.bAppend("# robots.txt fuer dorrador root" & vbCrLf &
"User-agent: *" & vbCrLf &
"Disallow: /bin/" & vbCrLf &
"Disallow: /css/" & vbCrLf &
"Disallow: /customupload/" & vbCrLf &
"Disallow: /External/" & vbCrLf &
"Disallow: /ie50/" & vbCrLf &
"Disallow: /images/" & vbCrLf &
"Disallow: /dorrador/" & vbCrLf &
"Disallow: /myhomepage/" & vbCrLf &
"Disallow: /services/" & vbCrLf &
"Disallow: /sound/" & vbCrLf &
"Disallow: /template/" & vbCrLf &
"User(-agent) : EmailCollector()" & vbCrLf &
"Disallow: /")

        ' The CMS rules block the scripts and MBM folders, the same names refused as portal
        ' folders.
        sRobotCMS.bAppend("# robots.txt fuer dorrador CMS" & vbCrLf &
"User-agent: *" & vbCrLf &
"Disallow: /scripts/" & vbCrLf &
"Disallow: /MBM/" & vbCrLf &
"User(-agent) : EmailCollector()" & vbCrLf &
"Disallow: /")

        ' No Try here, so a write error propagates to the caller of gbCreateRobotIndexing.
        fw = FileObjects.FileSystem.CreateTextFileUnicode(oClientInfo.sAppPath & "/robots.txt", True)
        fw.Write(sRobot.sString)
        fw.Close()

        fw = FileObjects.FileSystem.CreateTextFileUnicode(oClientInfo.sAppPath & "/CMS/robots.txt", True)
        fw.Write(sRobotCMS.sString)
        fw.Close()

        Return True
    End Function

#End Region

#Region "Befüllen der tdCMSDirectPageDatabases"

    Public Shared Function gbDirectPageDatabaseExists(ByVal oClientInfo As Data.ClientInfo, ByVal sName As String, ByVal sType As String) As Boolean
        ' True when another database already uses this name for the type. The current database is
        ' excluded, so keeping its own name does not count as a clash.
        Return Data.DataMethods.gbDBExists(oClientInfo, "Name", "tdCMSDirectPageDatabases",
            "Name=" & DataTools.gsStr2Sql(sName) &
            " AND DatabaseName<>" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False)) &
            " AND Type=" & DataTools.gsStr2Sql(sType),
            PublicEnums.wfEnumDataSources.wfSourceDBMaster)
    End Function

    Public Shared Function gbAddDirectPageDatabase(ByVal oClientInfo As Data.ClientInfo, ByVal sName As String, ByVal sType As String) As Boolean
        Dim sSql As String
        ' The current database's entry for the type is deleted before the insert. If the insert
        ' does not affect exactly one row, False is returned with the old entry already gone.
        Data.DataMethods2.glDBDelete(oClientInfo, "tdCMSDirectPageDatabases", "DatabaseName=" & DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False)) &
            " AND Type=" & DataTools.gsStr2Sql(sType), PublicEnums.wfEnumDataSources.wfSourceDBMaster)
        sSql = "INSERT tdCMSDirectPageDatabases(Name,DatabaseName,Type)VALUES($01,$02,$03)"
        sSql = StringFunctions.Replace(sSql, "$01", DataTools.gsStr2Sql(sName), True)
        sSql = StringFunctions.Replace(sSql, "$02", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentDatabase(False)), True)
        sSql = StringFunctions.Replace(sSql, "$03", DataTools.gsStr2Sql(sType), True)
        If Data.DataMethods2.glDBExecute(oClientInfo, sSql, PublicEnums.wfEnumDataSources.wfSourceDBMaster) <> 1 Then Return False
        Return True
    End Function

#End Region

#Region "Alternativmodi"

    ''' <summary>
    ''' Selects the table pair consulted for an alternative: contents, formats or layouts.
    ''' </summary>
    Public Enum wfEnumAlternativeMode
        wfAlternativeContent
        wfAlternativeFormat
        wfAlternativeLayout
    End Enum

    Public Shared Function glGetAlternativeModeID(ByVal oInfo As ASPCMSInfo, ByVal lID As Integer, ByVal wfMode As wfEnumAlternativeMode) As Integer
        ' Passes False for both temp flags, so only formulas and committed status values decide
        ' the alternative.
        Return glGetAlternativeModeID(oInfo, lID, wfMode, False, False)
    End Function

    Public Shared Function glGetAlternativeModeID(ByVal oInfo As ASPCMSInfo, ByVal lID As Integer, ByVal wfMode As wfEnumAlternativeMode,
                                                  ByVal bWithTemp As Boolean, ByVal bOnlyTemp As Boolean) As Integer
        Dim lAltModeStatus As Integer = 0
        Dim sStatusValue As String = String.Empty
        Dim lAltModeID As Integer = 0
        ' Only content and format are handled here; layout returns 0 from this method.
        Select Case wfMode
            Case wfEnumAlternativeMode.wfAlternativeContent
                lAltModeStatus = DataTypeFunctions.glCInt(Data.DataMethods.gsGetDBValueCache(oInfo.oClientInfo, "ModeStatusID", "tdCMSContents", "ContentID=" & DataTypeFunctions.gsCStr(lID),
                "", PublicEnums.wfEnumDataSources.wfSourceDB))
                ' A ModeStatusID of 0 means the content has no alternative modes, and 0 is
                ' returned.
                If lAltModeStatus <> 0 Then
                    sStatusValue = gsStatusGetValue(oInfo, lAltModeStatus, bWithTemp, bOnlyTemp)
                    ' An exact StatusValue match is tried first. If none is found, including for
                    ' an empty status value, glGetAdditionalAlternativeMode tries the generic
                    ' entries.
                    If sStatusValue.Length > 0 Then
                        lAltModeID = DataTypeFunctions.glCInt(Data.DataMethods.gsGetDBValueCache(oInfo.oClientInfo, "StatusContentID",
                                                                        "tdCMSContentModes", "ContentID=" & DataTypeFunctions.gsCStr(lID) & " and StatusValue like " & DataTools.gsStr2Sql(sStatusValue), "", PublicEnums.wfEnumDataSources.wfSourceDB))
                    End If
                    If lAltModeID = 0 Then
                        lAltModeID = glGetAdditionalAlternativeMode(oInfo, lID, sStatusValue, wfEnumAlternativeMode.wfAlternativeContent)
                    End If
                End If
            Case wfEnumAlternativeMode.wfAlternativeFormat
                lAltModeStatus = DataTypeFunctions.glCInt(Data.DataMethods.gsGetDBValueCache(oInfo.oClientInfo, "ModeStatusID", "tdCMSFormats", "FormatID=" & DataTypeFunctions.gsCStr(lID),
                "", PublicEnums.wfEnumDataSources.wfSourceDB))
                ' Same two-step lookup for formats, using tdCMSFormatModes and StatusFormatID.
                If lAltModeStatus <> 0 Then
                    sStatusValue = gsStatusGetValue(oInfo, lAltModeStatus, bWithTemp, bOnlyTemp)
                    If sStatusValue.Length > 0 Then
                        lAltModeID = DataTypeFunctions.glCInt(Data.DataMethods.gsGetDBValueCache(oInfo.oClientInfo, "StatusFormatID",
                                                                        "tdCMSFormatModes", "FormatID=" & DataTypeFunctions.gsCStr(lID) & " and StatusValue like " & DataTools.gsStr2Sql(sStatusValue), "", PublicEnums.wfEnumDataSources.wfSourceDB))
                    End If
                    If lAltModeID = 0 Then
                        lAltModeID = glGetAdditionalAlternativeMode(oInfo, lID, sStatusValue, wfEnumAlternativeMode.wfAlternativeFormat)
                    End If
                End If
        End Select
        Return lAltModeID
    End Function

    Public Shared Function glGetAdditionalAlternativeMode(ByVal oInfo As ASPCMSInfo, ByVal lID As Integer, ByVal sStatusValue As String, ByVal wfMode As wfEnumAlternativeMode) As Integer
        Dim lAltModeID As Integer = 0

        Dim sModeClause As String = gsGetAlternativeModeClause(sStatusValue)

        ' No generic clause means no alternative, and 0 is returned.
        If String.IsNullOrEmpty(sModeClause) Then Return lAltModeID

        Select Case wfMode
            Case wfEnumAlternativeMode.wfAlternativeContent
                lAltModeID = DataTypeFunctions.glCInt(Data.DataMethods.gsGetDBValueCache(oInfo.oClientInfo, "StatusContentID",
                                                                    "tdCMSContentModes", "ContentID=" & DataTypeFunctions.gsCStr(lID) & " and StatusValue" & sModeClause, "", PublicEnums.wfEnumDataSources.wfSourceDB))
            Case wfEnumAlternativeMode.wfAlternativeFormat
                lAltModeID = DataTypeFunctions.glCInt(Data.DataMethods.gsGetDBValueCache(oInfo.oClientInfo, "StatusFormatID",
                                                                    "tdCMSFormatModes", "FormatID=" & DataTypeFunctions.gsCStr(lID) & " and StatusValue" & sModeClause, "", PublicEnums.wfEnumDataSources.wfSourceDB))
            Case wfEnumAlternativeMode.wfAlternativeLayout
                ' Layout alternatives are matched on SiteTypeClassMode, with 0 as the default when
                ' no row is found.
                lAltModeID = Data.DataMethods.glGetDBValue(oInfo.oClientInfo, "ModeLayoutID", "tdCMSLayoutLayouts", "LayoutID=" & lID & " AND SiteTypeClassMode" & sModeClause, 0, PublicEnums.wfEnumDataSources.wfSourceDB)
            Case Else
                lAltModeID = 0
        End Select
        Return lAltModeID
    End Function

    Friend Shared Function gsGetAlternativeModeClause(ByVal sStatusValue As String) As String
        Dim sModeClause As String = String.Empty
        ' An empty value matches entries stored as "$EMPTY$", a positive number matches ">0" and a
        ' negative one "<0". For example, status "7" gives LIKE '>0'.
        If String.IsNullOrEmpty(sStatusValue) Then
            sModeClause = " LIKE " & DataTools.gsStr2Sql("$EMPTY$")
        Else
            ' A value that glCInt turns into 0 gives no clause, so the caller finds no generic
            ' alternative.
            If DataTypeFunctions.glCInt(sStatusValue) > 0 Then
                sModeClause = " LIKE " & DataTools.gsStr2Sql(">0")
            ElseIf DataTypeFunctions.glCInt(sStatusValue) < 0 Then
                sModeClause = " LIKE " & DataTools.gsStr2Sql("<0")
            End If
        End If

        Return sModeClause
    End Function

#End Region

    Public Shared Function gsDecryptDirectCMSPassword(ByVal sPassword As String) As String
        ' Decrypts with the same key that gsEncryptDirectCMSPassword uses.
        Return Sys.Tools.BasicFunctions.gsDecrypt(sPassword, msDirectCMSKey)
    End Function

    Public Shared Function gsEncryptDirectCMSPassword(ByVal sPassword As String) As String
        Return Sys.Tools.BasicFunctions.gsEncrypt(sPassword, msDirectCMSKey)
    End Function

    Public Shared Function gsReplaceRefreshKey(ByVal oinfo As ASPCMSInfo, ByVal sHTML As String) As String
        ' Encrypts "callID;ticks", so each call yields a different key for the same page call.
        Dim sRet As String = XmlFunctions.gsXMLEncrypt(Sys.Tools.DataTypeFunctions.gsCStr(oinfo.lCurrentPageCallID) & ";" & Now.Ticks, "RefreshKey")
        sRet = StringFunctions.Mid(sRet, 8, StringFunctions.Len(sRet) - 15)
        ' Every occurrence of the wfRefreshKey placeholder becomes "&Refresh=<trimmed key>".
        sHTML = StringFunctions.Replace(sHTML, oinfo.wfRefreshKey, "&Refresh=" & sRet, True)
        Return sHTML
    End Function

    Public Shared Function gbIsCurrentBrowser(ByVal oInfo As ASPCMSInfo, ByVal sBrowserType As String) As Boolean
        If Not oInfo.oRequest Is Nothing Then
            If Not oInfo.oRequest.Browser Is Nothing Then
                If Not String.IsNullOrEmpty(oInfo.oRequest.Browser.Browser) Then
                    ' Compares after UCase, so "ie" matches "IE". It returns False when there is
                    ' no request, no browser information or no browser name.
                    If StringFunctions.UCase(oInfo.oRequest.Browser.Browser) = StringFunctions.UCase(sBrowserType) Then
                        Return True
                    End If
                End If
            End If
        End If
        Return False
    End Function

End Class
