' Renders CMS layouts ("designs") to HTML and caches both the base markup and the per-layout
' settings read from the database. sGetDesign is the entry point. It resolves which layout applies
' for the current form mode and status, and gets the base markup through sGetLayout. It caches
' that markup per layout and format in mcolDesigns, then applies per-request replacements: site
' lists, content, menus, styles, nested $Design:n$ and $InfoView_x$ markers, class-action
' placeholders and permissions. Layout settings are filled together by mCacheLayout under
' "LayoutID_<id>" keys and data-view settings together by mCacheSiteType under "Layout_<id>" keys,
' and every read of those collections depends on the matching cache method having run first.
Imports dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin
Imports dorrador.BusinessTasks.CMS.CMSContentTypes.wfICMSContentTypes
Imports dorrador.BusinessTasks.CMS.CMSPermissions
Imports dorrador.Sys.Data
Imports dorrador.Sys.DataViews
Imports dorrador.Sys.Tools
Imports dorrador.FrontendSystem.AspSystem
Imports dorrador.Sys.Misc.Enumerations
Imports dorrador.BusinessTasks.CMS

Public Class ASPCMSDesign
    ''' <summary>
    ''' Rendered design HTML keyed "LayoutID_&lt;layout&gt;_&lt;format&gt;". It holds the markup
    ''' after format, action, translation and site-type-0 class-action replacement, but before any
    ''' per-request step, so one entry serves every later call for the same layout and format.
    ''' </summary>
    Private mcolDesigns As New Collection
    Private mcolClassActions As New Collection
    ''' <summary>
    ''' Mode-specific layout IDs keyed "Layout_&lt;design&gt;_Mode_&lt;form mode&gt;", added by
    ''' sGetDesign after a database lookup so that lookup is not repeated for the same design and
    ''' mode.
    ''' </summary>
    Private mcolModeLayouts As New Collection
    ''' <summary>
    ''' This collection and every one below it down to mcolDataViewEntitySetReadRecordHistory are
    ''' keyed "Layout_&lt;id&gt;" and are added to together by mCacheSiteType, so a key present in
    ''' mcolSiteTypeID is present in all of them.
    ''' </summary>
    Private mcolSiteTypeClassID As New Collection
    Private mcolSiteTypeID As New Collection
    Private mcolDataView As New Collection
    Private mcolDataViewFields As New Collection
    Private mcolDataViewTargetFields As New Collection
    Private mcolDataViewTargetStatus As New Collection
    Private mcolDataViewTargetFields2 As New Collection
    Private mcolDataViewTargetStatus2 As New Collection
    Private mcolDataViewReferenceFields As New Collection
    Private mcolDataViewReferenceStatus As New Collection
    Private mcolDataViewReferenceDefault As New Collection
    Private mcolDataViewReferenceFields2 As New Collection
    Private mcolDataViewReferenceStatus2 As New Collection
    Private mcolDataViewReferenceDefault2 As New Collection
    Private mcolDataViewDirectEntity As New Collection
    Private mcolDataViewDirectEntityField As New Collection
    Private mcolDataViewEventParameter As New Collection
    Private mcolDataViewEventParameterStatus As New Collection
    Private mcolDataViewSort As New Collection
    Private mcolDataViewDynamicValuesStatus As New Collection
    Private mcolDataViewNullReferenceType As New Collection
    Private mcolDataViewNullReferenceStatus As New Collection
    Private mcolDataViewNullReferenceField As New Collection
    Private mcolDataViewFreeClause As New Collection
    Private mcolDataViewEntitySearchHistoryStatus As New Collection
    Private mcolDataViewEntitySearchHistory As New Collection
    Private mcolDataViewEntitySetReadRecordHistory As New Collection
    Private mcolLayoutSiteTypeClassID As New Collection
    ''' <summary>
    ''' This collection and every one below it down to mcolLayoutCenterHorizontal are keyed
    ''' "LayoutID_&lt;id&gt;" and are filled together by mCacheLayout; the entry in
    ''' mcolLayoutFormatID doubles as the marker that a layout has been cached.
    ''' </summary>
    Private mcolLayoutFormatID As New Collection
    Private mcolLayoutFormName As New Collection
    Private mcolLayoutFormEncType As New Collection
    Private mcolLayoutActionClass As New Collection
    Private mcolLayoutScrollbar As New Collection
    Private mcolLayoutWidth As New Collection
    Private mcolLayoutHeight As New Collection
    Private mcolLayoutContentTypeBackground As New Collection
    Private mcolLayoutCacheLayout As New Collection
    Private mcolLayoutBusinessTaskFullName As New Collection
    Private mcolLayoutModeStatusID As New Collection
    Private mcolLayoutTableTags As New Collection
    Private mcolLayoutCacheUserHTML As New Collection
    Private mcolLayoutCacheRowLayout As New Collection
    Private mcolLayoutCenterHorizontal As New Collection

    ''' <summary>
    ''' Current nesting depth of msReplaceDesign; as an instance field it counts across the
    ''' recursive sGetDesign calls that nested $Design:n$ markers cause, and msReplaceDesign stops
    ''' expanding beyond 100 levels.
    ''' </summary>
    Private mlCall As Integer

    ''' <summary>
    ''' Overload with the edit icon in vertical placement and no row markers on TR tags.
    ''' </summary>
    Public Function sGetDesign(ByVal oinfo As ASPCMSInfo, _
                                ByVal lDesign As Integer, _
                                ByRef lFormatID As Integer) As String
        Return sGetDesign(oinfo, lDesign, lFormatID, False)
    End Function

    ''' <summary>
    ''' Overload that leaves bSignTR off, so the table rows built by sGetLayout carry no
    ''' wfTR&lt;row&gt; attribute.
    ''' </summary>
    Public Function sGetDesign(ByVal oinfo As ASPCMSInfo, _
                                ByVal lDesign As Integer, _
                                ByRef lFormatID As Integer, _
                                ByVal bHorizontal As Boolean) As String
        Return sGetDesign(oinfo, lDesign, lFormatID, bHorizontal, False)
    End Function

    ''' <summary>
    ''' lFormatID is in and out: the incoming value is a fallback format, and the format actually
    ''' used is written back. The result is the fully replaced HTML, wrapped with an edit handle
    ''' when mbAddModeInfo applies.
    ''' </summary>
    Public Function sGetDesign(ByVal oInfo As ASPCMSInfo, _
                                ByVal lDesign As Integer, _
                                ByRef lFormatID As Integer, _
                                ByVal bHorizontal As Boolean, _
                                ByVal bSignTR As Boolean) As String
        'caches layout design with replaced site list

        Dim bIgnoreClassActions As Boolean
        Dim bEntity As Boolean
        Dim lSiteTypeClassID As Integer
        Dim lSiteTypeID As Integer
        Dim lModeStatusID As Integer

        Dim lDefaultLayoutID As Integer
        Dim oPermissionClass As ICMSAddinPermission
        Dim oFASCMS As New FastString
        Dim sFormName As String
        Dim sEncType As String
        Dim sActionClass As String
        Dim sBusinessTaskFullName As String
        Dim lOldFormatID As Integer
        Dim bScrollbar As Boolean
        Dim sFormat As String
        Dim sLayoutWidth As String
        Dim sLayoutHeight As String
        Dim lContentTypeBackground As Integer
        Dim sLayout As String
        Dim sRowLayout As String
        Dim bNoTR As Boolean

        ' Must run before the class ID read on the next line: on a cache miss it runs
        ' mCacheSiteType, which is what adds the "Layout_<design>" entry to mcolSiteTypeClassID.
        lSiteTypeID = lGetSiteType(oInfo, lDesign)
        lSiteTypeClassID = CInt(mcolSiteTypeClassID.Item("Layout_" & lDesign))

        ' The design ID and its site type are put on oInfo before any replacement, so the site
        ' object works against this layout.
        oInfo.lCurrentLayoutID = lDesign
        oInfo.oSite.bInitSiteType(oInfo, 0, lSiteTypeID)

        lModeStatusID = -1
        Try
            ' Cached mode layout for the form mode stored under "FormMode_<class>"; a missing key
            ' throws, which leaves -1 and sends control to the database lookup below.
            lModeStatusID = CInt(mcolModeLayouts.Item("Layout_" & lDesign & "_Mode_" & oInfo.oCMSInfos.lProp("FormMode_" & lSiteTypeClassID)))
        Catch ex As Exception
            lModeStatusID = -1
        End Try
        ' For site type class 1 in a mode above 10 the cached value is overridden by an uncached
        ' lookup with the mode minus 10, e.g. lMode 12 searches SiteTypeClassMode like '2'.
        If lSiteTypeClassID = 1 And oInfo.lMode > 10 Then
            'Editmode, forms should derive the Layout definition from the entity
            lModeStatusID = glGetDBValue(oInfo.oClientInfo, "ModeLayoutID", "tdCMSLayoutLayouts", "LayoutID=" & lDesign & " AND SiteTypeClassMode like " & gsStr2Sql(gsCStr(oInfo.lMode - 10)))
        End If
        ' On a miss with a form mode other than "0" the lookup result is added to mcolModeLayouts
        ' so the next call takes the cached path; with form mode "0" no lookup is made and 0 is
        ' used.
        If lModeStatusID = -1 Then
            If oInfo.oCMSInfos.sProp("FormMode_" & lSiteTypeClassID, "0") <> "0" Then
                lModeStatusID = glGetDBValue(oInfo.oClientInfo, "ModeLayoutID", "tdCMSLayoutLayouts", "LayoutID=" & lDesign & " AND SiteTypeClassMode like " & gsStr2Sql(oInfo.oCMSInfos.sProp("FormMode_" & lSiteTypeClassID, "0")))
                mcolModeLayouts.Add(lModeStatusID, "Layout_" & lDesign & "_Mode_" & oInfo.oCMSInfos.sProp("FormMode_" & lSiteTypeClassID, "0"))
            Else
                lModeStatusID = 0
            End If
        End If
        ' 0 means no mode-specific layout exists, so the requested design itself is rendered.
        If lModeStatusID = 0 Then lModeStatusID = lDesign
        'sub layouts have to be found
        lModeStatusID = mlGetAlternateLayoutID(oInfo, lModeStatusID, lDesign)

        sFormName = mcolLayoutFormName.Item("LayoutID_" & lModeStatusID)
        sEncType = mcolLayoutFormEncType.Item("LayoutID_" & lModeStatusID)
        lDefaultLayoutID = CInt(mcolLayoutFormatID.Item("LayoutID_" & lModeStatusID))
        sActionClass = mcolLayoutActionClass.Item("LayoutID_" & lModeStatusID)
        bScrollbar = CBool(mcolLayoutScrollbar.Item("LayoutID_" & lModeStatusID))
        sLayoutWidth = mcolLayoutWidth.Item("LayoutID_" & lModeStatusID)
        sLayoutHeight = mcolLayoutHeight.Item("LayoutID_" & lModeStatusID)
        lContentTypeBackground = CInt(mcolLayoutContentTypeBackground.Item("LayoutID_" & lModeStatusID))
        sRowLayout = mcolLayoutCacheRowLayout.Item("LayoutID_" & lModeStatusID)

        ' Format precedence is the layout's own FormatID, then the caller's lFormatID, then the
        ' format already current on oInfo. For example, layout format 0 and caller 0 with current
        ' format 3 gives 3, which is also returned through lFormatID.
        If lDefaultLayoutID = 0 Then
            If lFormatID <> 0 Then
                lDefaultLayoutID = lFormatID
            Else
                lDefaultLayoutID = oInfo.lCurrentFormatID
            End If
        End If
        lFormatID = lDefaultLayoutID
        ' A RowLayout of "-1" marks a layout built without its own TABLE wrapper (see sGetLayout);
        ' such layouts skip content and menu replacement below and are passed to mbAddModeInfo as
        ' menu entries.
        bNoTR = sRowLayout = "-1"

        bIgnoreClassActions = 14 = lSiteTypeClassID
        ' Site type class 6 switches sReplaceClassActions to entity handling; class 14 enables
        ' info view expansion near the end.
        bEntity = 6 = lSiteTypeClassID

        ' The previous current format is saved and restored after the permission step. Nested
        ' designs rendered in between see this layout's format as current, while mbAddModeInfo
        ' already sees the caller's format again.
        sFormat = oInfo.oFormat.sGetFormat(oInfo, lDefaultLayoutID)
        lOldFormatID = oInfo.lCurrentFormatID
        oInfo.lCurrentFormatID = lDefaultLayoutID

        ' "-1" marks a miss; a missing key throws and keeps it.
        sLayout = "-1"
        Try
            sLayout = CStr(mcolDesigns.Item("LayoutID_" & lModeStatusID & "_" & lFormatID))
        Catch ex As Exception
            sLayout = "-1"

        End Try

        ' On a miss the base markup gets only the replacements that do not depend on the request's
        ' site type: format and action placeholders, translation into oInfo.sLanguage, and class
        ' actions fetched with site type 0. The result is stored under the lookup key, so each
        ' format of a layout gets its own entry.
        If sLayout = "-1" Then
            sLayout = sGetLayout(oInfo, lModeStatusID, lSiteTypeClassID, bSignTR)
            sLayout = Replace(sLayout, oInfo.wfCacheDesignFormat, sFormat)
            sLayout = Replace(sLayout, oInfo.wfCacheDesignAction, gsActionCMS(oInfo))

            sLayout = gsTranslateContent(oInfo.oClientInfo, sLayout, oInfo.sLanguage)

            If bEntity Then
                sLayout = sReplaceClassActions(oInfo, lModeStatusID, sLayout, 0, True)
            Else
                sLayout = sReplaceClassActions(oInfo, lModeStatusID, sLayout, 0, False)
            End If

            mcolDesigns.Add(sLayout, "LayoutID_" & lModeStatusID & "_" & lFormatID)
        End If

        ' sReplaceList is run with this site type set as current, and it is put back to 0
        ' immediately after that call.
        oInfo.lCurrentSiteTypeID = lSiteTypeID
        sLayout = oInfo.oSite.sReplaceList(oInfo, sLayout)
        oInfo.lCurrentSiteTypeID = 0

        ' For entity layouts this pass only loads the data view and copies target field values
        ' into temp_Status_ properties. It has to come before content, menu and the later
        ' class-action pass so those read the entity's current status values.
        If bEntity Then sLayout = sReplaceClassActions(oInfo, lModeStatusID, sLayout, lSiteTypeID, True, True)

        'if class action has reset current site type, no useful informations can shown
        If Not bNoTR Then
            sLayout = oInfo.oSite.sReplaceContent(oInfo, sLayout)
            sLayout = oInfo.oSite.sReplaceMenu(oInfo, sLayout)
        End If

        ' Adds class attributes to styled tags using this layout's format.
        sLayout = sReplaceStyles(oInfo, sLayout, lFormatID)

        ' Expands nested $Design:n$ markers; the second pass after the class actions expands any
        ' marker that the class-action replacement introduced.
        sLayout = msReplaceDesign(oInfo, sLayout)

        ' The second class-action pass runs with the real site type. Placeholders flagged -1 in
        ' the action recordset resolve to their "_<siteType>" properties, and for entity layouts
        ' the data view content is merged here.
        oInfo.lCurrentSiteTypeID = lSiteTypeID

        If bEntity Then
            sLayout = sReplaceClassActions(oInfo, lModeStatusID, sLayout, lSiteTypeID, True)
        Else
            sLayout = sReplaceClassActions(oInfo, lModeStatusID, sLayout, lSiteTypeID, False)

        End If
        oInfo.lCurrentSiteTypeID = 0

        sLayout = msReplaceDesign(oInfo, sLayout)

        ' Info view markers are expanded only for site type class 14, after all other
        ' replacements.
        If lSiteTypeClassID = 14 Then
            'infoview
            sLayout = msReplaceInfoView(oInfo, sLayout)

        End If

        ' Only layouts with a form name consult a permission class chosen by action class and
        ' business task full name. Without such a class, or without a form, gsClearPermission is
        ' applied with the site type class instead.
        If sFormName <> "" Then
            sActionClass = mcolLayoutActionClass.Item("LayoutID_" & lModeStatusID)
            sBusinessTaskFullName = mcolLayoutBusinessTaskFullName.Item("LayoutID_" & lModeStatusID)
            oPermissionClass = oInfo.oAddinPermissionClass(sActionClass, sBusinessTaskFullName)
            If Not oPermissionClass Is Nothing Then
                sLayout = oPermissionClass.gsCheckPermission(oInfo, lSiteTypeID, sLayout)
            Else
                sLayout = gsClearPermission(oInfo, lSiteTypeClassID, sLayout, True, True, True)
            End If
        Else
            sLayout = gsClearPermission(oInfo, lSiteTypeClassID, sLayout, True, True, True)
        End If


        oInfo.lCurrentFormatID = lOldFormatID

        ' bNoTR is passed as the menu flag, so row-less layouts get a row-style edit wrapper
        ' instead of a full table.
        mbAddModeInfo(oInfo, sLayout, lModeStatusID, bNoTR, bHorizontal)

        Return sLayout

    End Function

    Sub New()
    End Sub

    ''' <summary>
    ''' Returns the site type of a layout, loading the cache on first use. Every getter below
    ''' follows the same pattern: a sentinel default, then a lookup under On Error Resume Next that
    ''' leaves the sentinel when the key is missing. After that come mCacheSiteType and a second
    ''' lookup without error suppression.
    ''' </summary>
    Function lGetSiteType(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As Integer
        Dim lSiteType As Integer = -1
        On Error Resume Next
        lSiteType = mcolSiteTypeID.Item("Layout_" & lDesign)
        On Error GoTo 0

        ' mCacheSiteType stores 0 rather than -1 for an unknown layout, so such a layout triggers
        ' the database query only once.
        If lSiteType = -1 Then
            mCacheSiteType(oinfo, lDesign)

            lSiteType = mcolSiteTypeID.Item("Layout_" & lDesign)
        End If

        Return lSiteType
    End Function

    ''' <summary>
    ''' Data view number of the layout's site type; 0 when the layout is unknown or its site type
    ''' has no data view row.
    ''' </summary>
    Function lGetDataViewID(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As Integer
        Dim lDataView As Integer = -1

        On Error Resume Next
        lDataView = mcolDataView.Item("Layout_" & lDesign)
        On Error GoTo 0

        If lDataView = -1 Then
            mCacheSiteType(oinfo, lDesign)

            lDataView = mcolDataView.Item("Layout_" & lDesign)

        End If
        Return lDataView
    End Function

    ''' <summary>
    ''' The layout's DataViewFields value; sReplaceClassActions starts its field list from it.
    ''' </summary>
    Function sGetDataViewFields(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As String
        Dim sDataViewFields As String = "-1"

        On Error Resume Next
        sDataViewFields = mcolDataViewFields.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sDataViewFields = "-1" Then
            mCacheSiteType(oinfo, lDesign)

            sDataViewFields = mcolDataViewFields.Item("Layout_" & lDesign)

        End If
        Return sDataViewFields
    End Function

    ''' <summary>
    ''' Cached TargetField of the layout's data view, read by the same sentinel pattern.
    ''' </summary>
    Function sGetTargetField(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As String
        Dim sTargetField As String = "-1"

        On Error Resume Next
        sTargetField = mcolDataViewTargetFields.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sTargetField = "-1" Then
            mCacheSiteType(oinfo, lDesign)

            sTargetField = mcolDataViewTargetFields.Item("Layout_" & lDesign)

        End If
        Return sTargetField
    End Function

    Function sGetTargetField2(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As String
        Dim sTargetField As String = "-1"

        On Error Resume Next
        sTargetField = mcolDataViewTargetFields2.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sTargetField = "-1" Then
            mCacheSiteType(oinfo, lDesign)

            sTargetField = mcolDataViewTargetFields2.Item("Layout_" & lDesign)

        End If
        Return sTargetField
    End Function

    ''' <summary>
    ''' Integer getters use -1 as the miss sentinel; mCacheSiteType stores 0 for unknown layouts, so
    ''' -1 only appears when the key is missing.
    ''' </summary>
    Function lGetTargetStatus(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As Integer
        Dim lStatus As Integer = -1

        On Error Resume Next
        lStatus = mcolDataViewTargetStatus.Item("Layout_" & lDesign)
        On Error GoTo 0

        If lStatus = -1 Then
            mCacheSiteType(oinfo, lDesign)

            lStatus = mcolDataViewTargetStatus.Item("Layout_" & lDesign)

        End If
        Return lStatus
    End Function

    Function lGetTargetStatus2(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As Integer
        Dim lStatus As Integer = -1

        On Error Resume Next
        lStatus = mcolDataViewTargetStatus2.Item("Layout_" & lDesign)
        On Error GoTo 0

        If lStatus = -1 Then
            mCacheSiteType(oinfo, lDesign)

            lStatus = mcolDataViewTargetStatus2.Item("Layout_" & lDesign)

        End If
        Return lStatus
    End Function

    Function sGetReferenceField(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As String
        Dim sReferenceField As String = "-1"

        On Error Resume Next
        sReferenceField = mcolDataViewReferenceFields.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sReferenceField = "-1" Then
            mCacheSiteType(oinfo, lDesign)

            sReferenceField = mcolDataViewReferenceFields.Item("Layout_" & lDesign)

        End If
        Return sReferenceField
    End Function

    Function lGetReferenceStatus(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As Integer
        Dim lStatus As Integer = -1

        On Error Resume Next
        lStatus = mcolDataViewReferenceStatus.Item("Layout_" & lDesign)
        On Error GoTo 0

        If lStatus = -1 Then
            mCacheSiteType(oinfo, lDesign)

            lStatus = mcolDataViewReferenceStatus.Item("Layout_" & lDesign)

        End If
        Return lStatus
    End Function

    ''' <summary>
    ''' String getters for values that may legitimately be empty use "&lt;EMPTY&gt;" as the miss
    ''' sentinel, so an empty cached value is returned as it is rather than causing a reload.
    ''' </summary>
    Function sGetReferenceDefault(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As String
        Dim sDefault As String = "<EMPTY>"

        On Error Resume Next
        sDefault = mcolDataViewReferenceDefault.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sDefault = "<EMPTY>" Then
            mCacheSiteType(oinfo, lDesign)

            sDefault = mcolDataViewReferenceDefault.Item("Layout_" & lDesign)

        End If
        Return sDefault
    End Function

    Function sGetReferenceField2(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As String
        Dim sReferenceField As String = "-1"

        On Error Resume Next
        sReferenceField = mcolDataViewReferenceFields2.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sReferenceField = "-1" Then
            mCacheSiteType(oinfo, lDesign)

            sReferenceField = mcolDataViewReferenceFields2.Item("Layout_" & lDesign)

        End If
        Return sReferenceField
    End Function

    Function lGetReferenceStatus2(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As Integer
        Dim lStatus As Integer = -1

        On Error Resume Next
        lStatus = mcolDataViewReferenceStatus2.Item("Layout_" & lDesign)
        On Error GoTo 0

        If lStatus = -1 Then
            mCacheSiteType(oinfo, lDesign)

            lStatus = mcolDataViewReferenceStatus2.Item("Layout_" & lDesign)

        End If
        Return lStatus
    End Function

    Function sGetReferenceDefault2(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As String
        Dim sDefault As String = "<EMPTY>"

        On Error Resume Next
        sDefault = mcolDataViewReferenceDefault2.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sDefault = "<EMPTY>" Then
            mCacheSiteType(oinfo, lDesign)

            sDefault = mcolDataViewReferenceDefault2.Item("Layout_" & lDesign)

        End If
        Return sDefault
    End Function

    ''' <summary>
    ''' The collection holds an Integer; it is read into a string so "&lt;EMPTY&gt;" can mark a
    ''' miss, then converted back with glCInt.
    ''' </summary>
    Function lGetSortStatus(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As Integer
        Dim sValue As String = "<EMPTY>"

        On Error Resume Next
        sValue = mcolDataViewSort.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sValue = "<EMPTY>" Then
            mCacheSiteType(oinfo, lDesign)

            sValue = mcolDataViewSort.Item("Layout_" & lDesign)

        End If
        Return glCInt(sValue)
    End Function

    ''' <summary>
    ''' Same pattern as lGetSortStatus for the dynamic values status, returned as an Integer through
    ''' glCInt.
    ''' </summary>
    Function lGetSortDynamicValuesStatus(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As Integer
        Dim sValue As String = "<EMPTY>"

        On Error Resume Next
        sValue = mcolDataViewDynamicValuesStatus.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sValue = "<EMPTY>" Then
            mCacheSiteType(oinfo, lDesign)

            sValue = mcolDataViewDynamicValuesStatus.Item("Layout_" & lDesign)

        End If
        Return glCInt(sValue)
    End Function

    Function sGetNullReferenceField(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As String
        Dim sNullReferenceField As String = "<EMPTY>"

        On Error Resume Next
        sNullReferenceField = mcolDataViewNullReferenceField.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sNullReferenceField = "<EMPTY>" Then
            mCacheSiteType(oinfo, lDesign)

            sNullReferenceField = mcolDataViewNullReferenceField.Item("Layout_" & lDesign)

        End If
        Return sNullReferenceField
    End Function

    Function sGetFreeClause(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As String
        Dim sFreeClause As String = "<EMPTY>"

        On Error Resume Next
        sFreeClause = mcolDataViewFreeClause.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sFreeClause = "<EMPTY>" Then
            mCacheSiteType(oinfo, lDesign)

            sFreeClause = mcolDataViewFreeClause.Item("Layout_" & lDesign)

        End If
        Return sFreeClause
    End Function


    ''' <summary>
    ''' Same integer-through-string pattern for the entity search history status.
    ''' </summary>
    Function lGetEntitySearchHistoryStatus(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As Integer
        Dim sValue As String = "<EMPTY>"

        On Error Resume Next
        sValue = mcolDataViewEntitySearchHistoryStatus.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sValue = "<EMPTY>" Then
            mCacheSiteType(oinfo, lDesign)

            sValue = mcolDataViewEntitySearchHistoryStatus.Item("Layout_" & lDesign)

        End If
        Return glCInt(sValue)
    End Function

    Function sGetEntitySearchHistory(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As String
        Dim sValue As String = "<EMPTY>"

        On Error Resume Next
        sValue = mcolDataViewEntitySearchHistory.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sValue = "<EMPTY>" Then
            mCacheSiteType(oinfo, lDesign)

            sValue = mcolDataViewEntitySearchHistory.Item("Layout_" & lDesign)

        End If
        Return sValue
    End Function

    Function sGetEntitySetReadRecordHistory(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As String
        Dim sValue As String = "<EMPTY>"

        On Error Resume Next
        sValue = mcolDataViewEntitySetReadRecordHistory.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sValue = "<EMPTY>" Then
            mCacheSiteType(oinfo, lDesign)

            sValue = mcolDataViewEntitySetReadRecordHistory.Item("Layout_" & lDesign)

        End If
        Return sValue
    End Function


    ''' <summary>
    ''' Returns an Integer: the cached NullReferenceStatus converted through glCInt.
    ''' </summary>
    Function sGetNullReferenceStatus(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As Integer
        Dim sStatus As String = "<EMPTY>"

        On Error Resume Next
        sStatus = mcolDataViewNullReferenceStatus.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sStatus = "<EMPTY>" Then
            mCacheSiteType(oinfo, lDesign)

            sStatus = mcolDataViewNullReferenceStatus.Item("Layout_" & lDesign)

        End If
        Return glCInt(sStatus)
    End Function

    Function sGetNullReferenceType(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As String
        Dim sValue As String = "<EMPTY>"

        On Error Resume Next
        sValue = mcolDataViewNullReferenceType.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sValue = "<EMPTY>" Then
            mCacheSiteType(oinfo, lDesign)

            sValue = mcolDataViewNullReferenceType.Item("Layout_" & lDesign)

        End If
        Return sValue
    End Function

    Function sGetDirectEntity(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As String
        Dim sValue As String = "<EMPTY>"

        On Error Resume Next
        sValue = mcolDataViewDirectEntity.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sValue = "<EMPTY>" Then
            mCacheSiteType(oinfo, lDesign)

            sValue = mcolDataViewDirectEntity.Item("Layout_" & lDesign)

        End If
        Return sValue
    End Function

    Function sGetDirectEntityField(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As String
        Dim sValue As String = "<EMPTY>"

        On Error Resume Next
        sValue = mcolDataViewDirectEntityField.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sValue = "<EMPTY>" Then
            mCacheSiteType(oinfo, lDesign)

            sValue = mcolDataViewDirectEntityField.Item("Layout_" & lDesign)

        End If
        Return sValue
    End Function

    Function sGetEventParameter(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As String
        Dim sValue As String = "<EMPTY>"

        On Error Resume Next
        sValue = mcolDataViewEventParameter.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sValue = "<EMPTY>" Then
            mCacheSiteType(oinfo, lDesign)

            sValue = mcolDataViewEventParameter.Item("Layout_" & lDesign)

        End If
        Return sValue
    End Function

    Function lGetEventParameterStatus(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer) As Integer
        Dim sValue As String = "<EMPTY>"

        On Error Resume Next
        sValue = mcolDataViewEventParameterStatus.Item("Layout_" & lDesign)
        On Error GoTo 0

        If sValue = "<EMPTY>" Then
            mCacheSiteType(oinfo, lDesign)

            sValue = mcolDataViewEventParameterStatus.Item("Layout_" & lDesign)

        End If
        Return glCInt(sValue)
    End Function

    ''' <summary>
    ''' Expands every $Design:&lt;id&gt;$ marker by rendering that layout through
    ''' oinfo.oDesign.sGetDesign with the layout's own format. Rendered designs run through this
    ''' method again inside sGetDesign, and mlCall bounds that recursion.
    ''' </summary>
    Private Function msReplaceDesign(ByVal oinfo As ASPCMSInfo, ByVal sHTML As String) As String
        Dim lLayout As Integer
        Dim lLen As Integer
        Dim lPos As Integer
        Dim lDesignFormat As Integer
        Dim bStop As Boolean
        Dim sLayout As String

        msReplaceDesign = sHTML

        ' When the depth would exceed 100 the HTML is returned unchanged with its markers left in
        ' place; the counter is decremented on both exits so it always reflects the current depth.
        mlCall = mlCall + 1
        If mlCall > 100 Then
            mlCall = mlCall - 1
            Exit Function
        End If

        lLen = 1
        Do Until bStop
            ' The scan runs over the original sHTML while replacements go into the result, so
            ' markers inside inserted designs are handled by the nested call. For example,
            ' "a$Design:12$b" gives lPos 2 and the closing "$" at 12, so Mid(sHTML, 10, 2) = "12"
            ' and the next search starts at 12.
            lPos = InStr(lLen, sHTML, "$Design:")
            If lPos > 0 Then
                lLen = InStr(lPos + 1, sHTML, "$")
                lLayout = glCInt(Mid(sHTML, lPos + Len("$Design:"), lLen - lPos - Len("$Design:")))
                ' The nested layout's format comes from oFormat.lFormatID and is passed as the
                ' fallback format to sGetDesign.
                lDesignFormat = oinfo.oFormat.lFormatID(oinfo, lLayout)
                sLayout = oinfo.oDesign.sGetDesign(oinfo, lLayout, lDesignFormat)
                msReplaceDesign = Replace(msReplaceDesign, "$Design:" & lLayout & "$", sLayout)
            Else
                bStop = True
            End If
        Loop
        mlCall = mlCall - 1
    End Function

    ''' <summary>
    ''' Same scan as msReplaceDesign for "$InfoView_&lt;name&gt;$" markers, but the name stays a
    ''' string and is passed to InfoViewMethods.gsWriteInfoView; no depth counter is kept here.
    ''' </summary>
    Private Function msReplaceInfoView(ByVal oinfo As ASPCMSInfo, ByVal sHTML As String) As String
        Dim lLayout As String
        Dim lLen As Integer
        Dim lPos As Integer
        Dim bStop As Boolean
        Dim sLayout As String

        msReplaceInfoView = sHTML

        lLen = 1
        Do Until bStop
            lPos = InStr(lLen, sHTML, "$InfoView_")
            If lPos > 0 Then
                lLen = InStr(lPos + 1, sHTML, "$")
                lLayout = Mid(sHTML, lPos + Len("$InfoView_"), lLen - lPos - Len("$InfoView_"))
                sLayout = InfoViewMethods.gsWriteInfoView(oinfo.oClientInfo, lLayout, , False, False)
                msReplaceInfoView = Replace(msReplaceInfoView, "$InfoView_" & lLayout & "$", sLayout)
            Else
                bStop = True
            End If
        Loop
    End Function

    ''' <summary>
    ''' Overload for the full replacement, with bOnlySetDataviewStatus False.
    ''' </summary>
    Function sReplaceClassActions(ByVal oinfo As ASPCMSInfo, _
                                    ByVal lDesignID As Integer, _
                                    ByVal sHTML As String, _
                                    ByVal lSiteTypeID As Integer, _
                                    ByVal bEntity As Boolean) As String

        Return sReplaceClassActions(oinfo, lDesignID, sHTML, lSiteTypeID, bEntity, False)

    End Function

    ''' <summary>
    ''' Replaces class-action placeholders in sHTML with values from oCMSInfos and, for entity
    ''' layouts with a site type, drives the site type's data view. With bOnlySetDataviewStatus set,
    ''' it only copies the data view's first-row target values into temp_Status_ properties and
    ''' returns sHTML unchanged.
    ''' </summary>
    Function sReplaceClassActions(ByVal oinfo As ASPCMSInfo, _
                                    ByVal lDesignID As Integer, _
                                    ByVal sHTML As String, _
                                    ByVal lSiteTypeID As Integer, _
                                    ByVal bEntity As Boolean, _
                                    ByVal bOnlySetDataviewStatus As Boolean) As String
        Dim rsClassActions As FastRecordset
        Dim sActionName As String
        Dim sActions As String
        Dim oDataView As DataView
        Dim rs As Recordset
        Dim rs2 As Recordset
        Dim lSortStatus As Integer
        Dim lDynamicValuesStatus As Integer
        Dim sReferenceStatus As String
        Dim sReferenceValue As String
        Dim sSortReference As String = ""
        Dim sDynamicReference As String = ""
        Dim lNullReferenceType As String
        Dim lNullReferenceStatus As Integer
        Dim sNullReferenceField As String
        Dim sNullReferenceValue As String = ""
        Dim sDirectEntity As String = ""
        Dim sDirectEntityField As String = ""
        Dim sEventParameter As String = ""
        Dim lEventParameterStatus As Integer = 0
        Dim sFreeClause As String = ""
        Dim lEntitySearchHistoryStatus As Integer = 0
        Dim sEntitySearchHistory As String = ""
        Dim sEntitySetReadRecordHistory As String = ""

        Dim sDataViewFields As String

        sActionName = ""

        sReferenceValue = ""
        sReferenceStatus = ""
        sDirectEntity = ""
        sDirectEntityField = ""

        ' The layout's field list is the starting point; the direct entity field is appended
        ' further down when the data view defines one.
        sDataViewFields = sGetDataViewFields(oinfo, lDesignID)

        sReplaceClassActions = sHTML

        ' Site type 0 and a real site type request different action sets by swapping the -1 and 0
        ' arguments; sGetDesign uses the first for the cached markup and the second on each
        ' request.
        If lSiteTypeID = 0 Then
            rsClassActions = oinfo.rsCacheActionTextUseSiteType(lDesignID, -1, 0)
        Else
            rsClassActions = oinfo.rsCacheActionTextUseSiteType(lDesignID, 0, -1)
        End If
        rsClassActions.MoveFirst()

        ' The tdCMSDataViews row of the site type is read directly here, not through the cached
        ' getters; a site type without a row leaves the data view steps out.
        If bEntity And lSiteTypeID <> 0 Then
            rs = DataMethods.grsGetDBRecordset(oinfo.oClientInfo, "*", "tdCMSDataViews", "SiteTypeID=" & lSiteTypeID)
            If Not rs.EOF Then

                If rs("DirectEntity").sValue <> "" And rs("DirectEntityField").sValue <> "" Then
                    sDataViewFields = sDataViewFields & "," & rs("DirectEntityField").sValue
                End If
                sReferenceStatus = rs("ReferenceStatus").sValue
                ' Reference value precedence: the status's current value, then a temp_Status_
                ' property set earlier (for example by the status-only pass), then the configured
                ' ReferenceDefault.
                If sReferenceStatus <> "" Then
                    sReferenceValue = ASPCMSFunctions.gsStatusGetValue(oinfo, sReferenceStatus)
                    If sReferenceValue = "" Then
                        sReferenceValue = oinfo.oCMSInfos.sProp("temp_Status_" & sReferenceStatus, "")
                    End If
                    If sReferenceValue = "" Then
                        sReferenceValue = rs("ReferenceDefault").sValue
                    End If
                End If
                ' A status ID of 0 means not configured, so the sort, dynamic and null-reference
                ' values stay "".
                lSortStatus = rs("SortStatus").lValue
                If lSortStatus <> 0 Then
                    sSortReference = ASPCMSFunctions.gsStatusGetValue(oinfo, lSortStatus)
                End If
                lDynamicValuesStatus = rs("DynamicValuesStatus").lValue
                If lDynamicValuesStatus <> 0 Then
                    sDynamicReference = ASPCMSFunctions.gsStatusGetValue(oinfo, lDynamicValuesStatus)
                End If
                lNullReferenceType = rs("NullReferenceType").sValue
                lNullReferenceStatus = rs("NullReferenceStatus").lValue
                sNullReferenceField = rs("NullReferenceField").sValue
                If lNullReferenceStatus <> 0 Then
                    sNullReferenceValue = ASPCMSFunctions.gsStatusGetValue(oinfo, lNullReferenceStatus)
                End If
                sDirectEntity = rs("DirectEntity").sValue
                ' The direct entity field is only passed on when a direct entity is set.
                If sDirectEntity <> "" Then
                    sDirectEntityField = rs("DirectEntityField").sValue
                End If
                sEventParameter = rs("EventParameter").sValue
                lEventParameterStatus = rs("EventParameterStatus").lValue
                sFreeClause = rs("FreeClause").sValue
                lEntitySearchHistoryStatus = rs("EntitySearchHistoryStatus").lValue
                sEntitySearchHistory = rs("EntitySearchHistory").sValue
                sEntitySetReadRecordHistory = rs("EntitySetReadRecordHistory").sValue

                Dim sTargetField As String = rs("TargetField").sValue
                Dim lTargetStatus5 As Integer = rs("TargetStatus").lValue
                Dim sTargetField2 As String = rs("TargetField2").sValue
                Dim lTargetStatus6 As Integer = rs("TargetStatus2").lValue
                ' And binds tighter than Or. The data view is therefore built on every normal
                ' pass, but on the status-only pass only when at least one target field has a
                ' non-zero status; otherwise oDataView stays Nothing and is not used.
                If bOnlySetDataviewStatus And _
                    ((lTargetStatus5 <> 0 And sTargetField <> "") Or (lTargetStatus6 <> 0 And sTargetField2 <> "")) Or Not bOnlySetDataviewStatus Then

                    oDataView = oinfo.oDataView.goDataView(oinfo, _
                                                        rs("DataView").sValue, _
                                                        sDataViewFields, _
                                                        rs("ReferenceField").sValue, _
                                                        sReferenceValue, _
                                                        sSortReference, _
                                                        sDynamicReference, _
                                                        lNullReferenceType, _
                                                        sNullReferenceField, _
                                                        sNullReferenceValue, _
                                                        1, _
                                                        1, _
                                                        sEventParameter, _
                                                        lEventParameterStatus, _
                                                        sFreeClause, _
                                                       lEntitySearchHistoryStatus, _
                                                        sEntitySearchHistory, _
                                                      sEntitySetReadRecordHistory)
                End If

                If bOnlySetDataviewStatus Then

                    If (lTargetStatus5 <> 0 And sTargetField <> "") Or (lTargetStatus6 <> 0 And sTargetField2 <> "") Then
                        'set target Status variable from current dedicated dataViews First row
                        'this should allow to access Entities Process-State
                        'therefore the Process needs to exists before the render the Stage

                        Try
                            ' The target field is looked up with "." replaced by "_", e.g.
                            ' "tdX.State" reads column "tdX_State". Each write has its own Try, so
                            ' a failure on one target leaves that property unchanged and does not
                            ' stop the other.
                            oinfo.oCMSInfos.Prop("temp_Status_" & lTargetStatus5) = oDataView.rsData(Replace(sTargetField, ".", "_")).Value
                        Catch ex As Exception
                        End Try
                        Try
                            oinfo.oCMSInfos.Prop("temp_Status_" & lTargetStatus6) = oDataView.rsData(Replace(sTargetField2, ".", "_")).Value
                        Catch ex As Exception
                        End Try
                    End If

                Else
                    ' Normal pass: the data view's content is merged into the HTML together with
                    ' the direct entity and its field.
                    sReplaceClassActions = oinfo.oDataView.sReplaceContent(oinfo, sReplaceClassActions, oDataView, 0, 0, sDirectEntity, sDirectEntityField)

                End If
            End If

        End If

        ' The status-only pass ends here without touching any placeholder.
        If Not bOnlySetDataviewStatus Then

            Do Until rsClassActions.EOF
                ' A placeholder containing "@UserAttribute,1000@" expands to one action per
                ' attribute targeted at entity 1000. For example, "$Attr_@UserAttribute,1000@$"
                ' with attribute Color becomes "$Attr_Color$" and is filled from property
                ' "Attr_Color".
                If InStr(1, rsClassActions(0).sValue, "@UserAttribute,1000@") > 0 Then
                    'need a seperate action for every userattribute
                    rs2 = DataMethods.grsGetDBRecordset(oinfo.oClientInfo, "tdAttributes.AttributeName,tdAttributes.AttributeDesc", "tdAttributeTargets inner join tdAttributes on tdAttributes.AttributeName = tdAttributeTargets.AttributeName ", "AttributeEntity=1000")
                    Do Until rs2.EOF
                        sActionName = Replace(rsClassActions(0).sValue, "@UserAttribute,1000@", rs2.Item("AttributeName").sValue)
                        sActions = Mid(sActionName, 2, Len(sActionName) - 2)
                        If rsClassActions(1).lValue = -1 Then
                            sActions = sActions & "_" & lSiteTypeID
                        End If
                        sReplaceClassActions = Replace(sReplaceClassActions, sActionName, oinfo.oCMSInfos.sProp(sActions, ""))
                        rs2.MoveNext()
                    Loop
                Else
                    ' Column 0 holds the placeholder with one delimiter character at each end,
                    ' stripped to form the property name; column 1 set to -1 appends the site
                    ' type. For example, "@Title@" with site type 7 reads property "Title_7", and
                    ' a missing property replaces the placeholder with "".
                    sActions = Mid(rsClassActions(0).sValue, 2, Len(rsClassActions(0).sValue) - 2)
                    If rsClassActions(1).lValue = -1 Then
                        sActions = sActions & "_" & lSiteTypeID
                    End If
                    Dim sReplace As String = oinfo.oCMSInfos.sProp(sActions, "")
                    ' A value wrapped as "<![CDATA[...]]>" is unwrapped by dropping 9 leading and
                    ' 3 trailing characters, so the 15-character "<![CDATA[abc]]>" becomes Mid(…,
                    ' 10, 3) = "abc".
                    If Left(sReplace, 9) = "<![CDATA[" Then
                        sReplace = Mid(sReplace, 10, sReplace.Length - 3 - 9)
                    End If
                    sReplaceClassActions = Replace(sReplaceClassActions, rsClassActions(0).sValue, sReplace)
                End If
                rsClassActions.MoveNext()

            Loop

        End If

    End Function

    ''' <summary>
    ''' Loads the site-type and data-view settings of one layout with a single joined query and adds
    ''' them under the same key to every "Layout_" collection. It does nothing when mcolSiteTypeID
    ''' already holds the key, so repeated calls never re-add a key, which Collection.Add would
    ''' reject.
    ''' </summary>
    Private Sub mCacheSiteType(ByVal oinfo As ASPCMSInfo, ByVal lDesign As Integer)
        Dim rsDesign As Recordset
        Dim lSiteTypeClassID As Integer
        Dim lSiteTypeID As Integer
        Dim lDataView As Integer
        Dim sDataViewFields As String = ""
        Dim sTargetField As String = ""
        Dim lTargetStatus As Integer
        Dim sTargetField2 As String = ""
        Dim lTargetStatus2 As Integer
        Dim sReferenceField As String = ""
        Dim lReferenceStatus As Integer
        Dim sReferenceDefault As String = ""
        Dim sReferenceField2 As String = ""
        Dim lReferenceStatus2 As Integer
        Dim sReferenceDefault2 As String = ""
        Dim lSortStatus As Integer
        Dim lDynamicValuesStatus As Integer, lNullReferenceStatus As Integer
        Dim sNullReferenceType As String = "", sNullReferenceField As String = ""
        Dim sDirectEntity As String = "", sDirectEntityField As String = ""
        Dim sEventParameter As String = ""
        Dim lEventParameterStatus As Integer = 0
        Dim sFreeClause As String = ""
        Dim lEntitySearchHistoryStatus As Integer = 0
        Dim sEntitySearchHistory As String = ""
        Dim sEntitySetReadRecordHistory As String = ""

        lSiteTypeID = -1

        Try
            lSiteTypeID = mcolSiteTypeID.Item("Layout_" & lDesign)
        Catch ex As Exception
            lSiteTypeID = -1
        End Try
        If lSiteTypeID = -1 Then
            Try
                ' The left join to tdCMSDataViews keeps layouts whose site type has no data view
                ' row.
                rsDesign = DataMethods.grsGetDBRecordset(oinfo.oClientInfo, "SiteTypeClassID,tdCMSLayouts.SiteTypeID,tdCMSDataViews.DataView,tdCMSLayouts.DataViewFields,tdCMSDataViews.TargetField,tdCMSDataViews.TargetStatus,tdCMSDataViews.TargetField2,tdCMSDataViews.TargetStatus2,tdCMSDataViews.ReferenceField,tdCMSDataViews.ReferenceStatus,tdCMSDataViews.ReferenceDefault,tdCMSDataViews.SortStatus,tdCMSDataViews.DynamicValuesStatus,NullReferenceType,NullReferenceStatus,NullReferenceField,DirectEntity,DirectEntityField,tdCMSDataViews.ReferenceField2,tdCMSDataViews.ReferenceStatus2,tdCMSDataViews.ReferenceDefault2,tdCMSDataViews.EventParameter,tdCMSDataViews.EventParameterStatus,tdCMSDataViews.FreeClause, tdCMSDataViews.EntitySearchHistoryStatus,tdCMSDataViews.EntitySearchHistory,tdCMSDataViews.EntitySetReadRecordHistory", "tdCMSLayouts inner join tdCMSSiteTypes on tdCMSLayouts.SiteTypeID = tdCMSSiteTypes.SiteTypeID left join tdCMSDataViews on tdCMSLayouts.SiteTypeID = tdCMSDataViews.SiteTypeID", "LayoutID=" & lDesign)
                ' An unknown layout is cached with site type 0 and empty settings, so the getters'
                ' sentinels are not hit again and the database is asked only once.
                If rsDesign.EOF Then
                    lSiteTypeClassID = 0
                    lSiteTypeID = 0
                    lDataView = 0
                    sDataViewFields = ""
                    lDataView = 0

                    sTargetField = ""
                    lTargetStatus = 0
                    lTargetStatus2 = 0
                    sTargetField2 = ""
                    lReferenceStatus = 0
                    sReferenceField = ""
                    sReferenceDefault = ""
                    lReferenceStatus2 = 0
                    sReferenceField2 = ""
                    sReferenceDefault2 = ""
                    lSortStatus = 0
                    lDynamicValuesStatus = 0
                    sNullReferenceType = ""
                    lNullReferenceStatus = 0
                    sNullReferenceField = ""
                    sDirectEntity = ""
                    sDirectEntityField = ""
                    sEventParameter = ""
                    lEventParameterStatus = 0
                    sFreeClause = ""
                    lEntitySearchHistoryStatus = 0
                    sEntitySearchHistory = ""
                    sEntitySetReadRecordHistory = ""
                Else
                    lSiteTypeClassID = rsDesign("SiteTypeClassID").lValue
                    lSiteTypeID = rsDesign("SiteTypeID").lValue
                    lDataView = rsDesign("DataView").lValue
                    sDataViewFields = rsDesign("DataViewFields").sValue
                    sTargetField = rsDesign("TargetField").sValue
                    lTargetStatus = rsDesign("TargetStatus").lValue
                    sTargetField2 = rsDesign("TargetField2").sValue
                    lTargetStatus2 = rsDesign("TargetStatus2").lValue
                    sReferenceField = rsDesign("ReferenceField").sValue
                    lReferenceStatus = rsDesign("ReferenceStatus").lValue
                    sReferenceDefault = rsDesign("ReferenceDefault").sValue
                    sReferenceField2 = rsDesign("ReferenceField2").sValue
                    lReferenceStatus2 = rsDesign("ReferenceStatus2").lValue
                    sReferenceDefault2 = rsDesign("ReferenceDefault2").sValue
                    lSortStatus = rsDesign("SortStatus").lValue
                    lDynamicValuesStatus = rsDesign("DynamicValuesStatus").lValue
                    sNullReferenceType = rsDesign("NullReferenceType").sValue
                    lNullReferenceStatus = rsDesign("NullReferenceStatus").lValue
                    sNullReferenceField = rsDesign("NullReferenceField").sValue
                    sDirectEntity = rsDesign("DirectEntity").sValue
                    sDirectEntityField = rsDesign("DirectEntityField").sValue
                    sEventParameter = rsDesign("EventParameter").sValue
                    lEventParameterStatus = rsDesign("EventParameterStatus").lValue
                    sFreeClause = rsDesign("FreeClause").sValue
                    lEntitySearchHistoryStatus = rsDesign("EntitySearchHistoryStatus").lValue
                    sEntitySearchHistory = rsDesign("EntitySearchHistory").sValue
                    sEntitySetReadRecordHistory = rsDesign("EntitySetReadRecordHistory").sValue

                End If

            Catch ex As Exception
                ' On a query failure the error is logged and site type 0 is cached; values read
                ' before the failure are cached along with it.
                oinfo.oClientInfo.LogSysEvent("Fehler beim mCacheSiteType" & ex.Message)
                lSiteTypeID = 0
            End Try

            ' These adds run whether the query returned a row, returned none or failed, which
            ' keeps all "Layout_" collections in step.
            mcolSiteTypeID.Add(lSiteTypeID, "Layout_" & lDesign)
            mcolSiteTypeClassID.Add(lSiteTypeClassID, "Layout_" & lDesign)
            mcolDataView.Add(lDataView, "Layout_" & lDesign)
            mcolDataViewFields.Add(sDataViewFields, "Layout_" & lDesign)
            mcolDataViewTargetFields.Add(sTargetField, "Layout_" & lDesign)
            mcolDataViewTargetStatus.Add(lTargetStatus, "Layout_" & lDesign)
            mcolDataViewTargetFields2.Add(sTargetField2, "Layout_" & lDesign)
            mcolDataViewTargetStatus2.Add(lTargetStatus2, "Layout_" & lDesign)
            mcolDataViewReferenceFields.Add(sReferenceField, "Layout_" & lDesign)
            mcolDataViewReferenceStatus.Add(lReferenceStatus, "Layout_" & lDesign)
            mcolDataViewReferenceDefault.Add(sReferenceDefault, "Layout_" & lDesign)
            mcolDataViewSort.Add(lSortStatus, "Layout_" & lDesign)
            mcolDataViewDynamicValuesStatus.Add(lDynamicValuesStatus, "Layout_" & lDesign)
            mcolDataViewNullReferenceField.Add(sNullReferenceField, "Layout_" & lDesign)
            mcolDataViewNullReferenceStatus.Add(lNullReferenceStatus, "Layout_" & lDesign)
            mcolDataViewNullReferenceType.Add(sNullReferenceType, "Layout_" & lDesign)
            mcolDataViewReferenceFields2.Add(sReferenceField2, "Layout_" & lDesign)
            mcolDataViewReferenceStatus2.Add(lReferenceStatus2, "Layout_" & lDesign)
            mcolDataViewReferenceDefault2.Add(sReferenceDefault2, "Layout_" & lDesign)
            mcolDataViewDirectEntity.Add(sDirectEntity, "Layout_" & lDesign)
            mcolDataViewDirectEntityField.Add(sDirectEntityField, "Layout_" & lDesign)
            mcolDataViewEventParameter.Add(sEventParameter, "Layout_" & lDesign)
            mcolDataViewEventParameterStatus.Add(lEventParameterStatus, "Layout_" & lDesign)
            mcolDataViewFreeClause.Add(sFreeClause, "Layout_" & lDesign)
            mcolDataViewEntitySearchHistoryStatus.Add(lEntitySearchHistoryStatus, "Layout_" & lDesign)
            mcolDataViewEntitySearchHistory.Add(sEntitySearchHistory, "Layout_" & lDesign)
            mcolDataViewEntitySetReadRecordHistory.Add(sEntitySetReadRecordHistory, "Layout_" & lDesign)

        End If
    End Sub

    ''' <summary>
    ''' Loads the display settings of one layout into the "LayoutID_" collections unless
    ''' mcolLayoutFormatID already has it. Columns are read by position, so the select list must
    ''' keep its order: 1 FormatID, 2 FormName, 3 ActionClass, 4 LayoutWidth, 5 LayoutHeight, 6
    ''' Scrollbar, 7 ContentTypeBackground, 8 CacheLayout, 9 BusinessTaskFullName, 10 Enctype, 11
    ''' ModeStatusID, 12 TableTags, 13 UserHTML, 14 RowLayout, 15 CenterHorizontal.
    ''' </summary>
    Private Sub mCacheLayout(ByVal oinfo As ASPCMSInfo, ByVal lLayoutID As Integer)
        Dim rsLayout As FastRecordset
        Dim lFormatID As Integer = -1
        Dim sFormName As String = ""
        Dim sActionClass As String = ""
        Dim sEncType As String = ""
        Dim sLayoutWidth As String = ""
        Dim sLayoutHeight As String = ""
        Dim bScrollbar As Boolean
        Dim lContentTypeBackground As Integer
        Dim sCacheLayout As String = ""
        Dim sCacheUserHTML As String = ""
        Dim sCacheRowLayout As String = ""
        Dim sTableTags As String = ""
        Dim bCenterHorizontal As Boolean = False
        Dim lModeStatusID As Integer
        Dim sBusinessTaskFullName As String = ""

        lFormatID = -1
        On Error Resume Next
        lFormatID = mcolLayoutFormatID.Item("LayoutID_" & lLayoutID)
        On Error GoTo 0

        ' -1 marks an uncached layout; a layout without a row is stored with format 0 and empty
        ' values, so it is not queried again.
        If lFormatID = -1 Then

            rsLayout = DataMethods.gfrsGetFastRecordset(oinfo.oClientInfo, "tdCMSSiteTypes.SiteTypeClassID,FormatID,FormName,ActionClass,LayoutWidth,LayoutHeight, Scrollbar,ContentTypeBackground, CacheLayout,BusinessTaskFullName,Enctype,ModeStatusID,TableTags,UserHTML,RowLayout,CenterHorizontal", "tdCMSSiteTypes  inner join tdCMSLayouts on tdCMSSiteTypes.SiteTypeID=tdCMSLayouts.SiteTypeID  inner join tdCMSSiteTypeClasses on tdCMSSiteTypeClasses.SiteTypeClassID = tdCMSSiteTypes.SiteTypeClassID ", "LayoutID=" & lLayoutID)
            If Not rsLayout.EOF Then
                lFormatID = rsLayout(1).lValue
                sFormName = rsLayout(2).sValue
                sActionClass = rsLayout(3).sValue
                bScrollbar = rsLayout(6).bValue
                sLayoutWidth = rsLayout(4).sValue
                sLayoutHeight = rsLayout(5).sValue
                lContentTypeBackground = rsLayout(7).lValue
                ' CacheLayout is stored pre-built markup that sGetLayout returns directly when it
                ' is not empty.
                sCacheLayout = rsLayout(8).sValue
                sBusinessTaskFullName = rsLayout(9).sValue
                sEncType = rsLayout(10).sValue
                lModeStatusID = rsLayout(11).lValue
                sTableTags = rsLayout(12).sValue
                sCacheUserHTML = rsLayout(13).sValue
                sCacheRowLayout = rsLayout(14).sValue
                bCenterHorizontal = rsLayout(15).bValue
            Else
                lFormatID = 0
            End If

            mcolLayoutFormatID.Add(lFormatID, "LayoutID_" & lLayoutID)
            mcolLayoutFormName.Add(sFormName, "LayoutID_" & lLayoutID)
            mcolLayoutFormEncType.Add(sEncType, "LayoutID_" & lLayoutID)
            mcolLayoutActionClass.Add(sActionClass, "LayoutID_" & lLayoutID)
            mcolLayoutScrollbar.Add(bScrollbar, "LayoutID_" & lLayoutID)
            mcolLayoutWidth.Add(sLayoutWidth, "LayoutID_" & lLayoutID)
            mcolLayoutHeight.Add(sLayoutHeight, "LayoutID_" & lLayoutID)
            mcolLayoutContentTypeBackground.Add(lContentTypeBackground, "LayoutID_" & lLayoutID)
            mcolLayoutCacheLayout.Add(sCacheLayout, "LayoutID_" & lLayoutID)
            mcolLayoutBusinessTaskFullName.Add(sBusinessTaskFullName, "LayoutID_" & lLayoutID)
            mcolLayoutModeStatusID.Add(lModeStatusID, "LayoutID_" & lLayoutID)
            mcolLayoutTableTags.Add(sTableTags, "LayoutID_" & lLayoutID)
            mcolLayoutCacheUserHTML.Add(sCacheUserHTML, "LayoutID_" & lLayoutID)
            mcolLayoutCacheRowLayout.Add(sCacheRowLayout, "LayoutID_" & lLayoutID)
            mcolLayoutCenterHorizontal.Add(bCenterHorizontal, "LayoutID_" & lLayoutID)

        End If
    End Sub

    ''' <summary>
    ''' Overload with the edit icon placed as for a vertical list.
    ''' </summary>
    Private Function mbAddModeInfo(ByVal oInfo As ASPCMSInfo, ByRef sHTML As String, ByVal lLayoutID As Integer, ByVal bMenu As Boolean) As Boolean
        Return mbAddModeInfo(oInfo, sHTML, lLayoutID, bMenu, False)
    End Function

    ''' <summary>
    ''' In Edit or Maintain mode for a logged-in client, wraps the HTML with a layout icon whose
    ''' click calls gbCallSectionDesigner for this layout. Returns False only when no client ID is
    ''' set, and True otherwise whether or not sHTML was changed.
    ''' </summary>
    Private Function mbAddModeInfo(ByVal oInfo As ASPCMSInfo, ByRef sHTML As String, ByVal lLayoutID As Integer, ByVal bMenu As Boolean, ByVal bHorizontal As Boolean) As Boolean
        Dim sFormat As String
        Dim sHTML2 As String = ""
        Dim sLayoutDesc As String
        Dim sOnClick As String

        If oInfo.oCMSInfos.sProp("Login_ClientID", "") = "" Then Return False

        If oInfo.lMode = ASPCMSSiteMode.Edit Or oInfo.lMode = ASPCMSSiteMode.Maintain Then
            ' The TEMP_EditMode flag limits the script includes and onload variables to the first
            ' wrapped design while the property stays -1.
            If oInfo.oCMSInfos.lProp("TEMP_EditMode") = 0 Then
                ASPCMSFunctions.gbAddScriptInclude(oInfo, "/CMS/Scripts/Default.js")
                ASPCMSFunctions.gbAddScriptInclude(oInfo, "/IE50/js/wfWindow.js")
                oInfo.sScriptOnload = oInfo.sScriptOnload & " msClientID='" & oInfo.oCMSInfos.sProp("Login_ClientID", "") & "'; msWebPageRoot='" & oInfo.oClientInfo.sWebPageRoot & "';"
                oInfo.oCMSInfos.Prop("TEMP_EditMode") = -1
            End If

            ' The layout description is read on every call and placed inside single quotes in the
            ' onclick call.
            sLayoutDesc = DataMethods.gsGetDBValue(oInfo.oClientInfo, "LayoutDesc", "tdCMSLayouts", "LayoutID=" & lLayoutID)
            sOnClick = " Onclick=""gbCallSectionDesigner(1000," & lLayoutID & ",1,'" & sLayoutDesc & "');"" "

            ' Uses oInfo's current format, which sGetDesign has already restored to the caller's
            ' value.
            sFormat = oInfo.oFormat.sGetFormat(oInfo, oInfo.lCurrentFormatID)

            ' A standalone layout becomes a one-row table with the content cell at 100% width and
            ' an icon cell. A menu layout in vertical placement becomes a TR holding the content
            ' cell and a 20px icon cell. In horizontal placement the content is emitted as it is,
            ' followed by a 20px icon TD.
            If Not bMenu Then
                sHTML2 = sHTML2 & "<TABLE BORDER=0 CELLSPACING=0 CELLPADDING=0 " & sFormat & " height=100% width=100% >"
                sHTML2 = sHTML2 & "<TR  " & sFormat & " >"

                sHTML2 = sHTML2 & "<TD width=100% " & sFormat & " >"
                sHTML2 = sHTML2 & sHTML
                sHTML2 = sHTML2 & "</TD>"

                sHTML2 = sHTML2 & "<TD " & sFormat & " >"
                sHTML2 = sHTML2 & "<IMG Src=""CMSLayout.gif"" " & sOnClick & ">"
                sHTML2 = sHTML2 & "</TD>"
                sHTML2 = sHTML2 & "</TR>"
                sHTML2 = sHTML2 & "</TABLE>"
            Else
                If Not bHorizontal Then
                    sHTML2 = sHTML2 & "<TR  " & sFormat & " >"
                    sHTML2 = sHTML2 & "<TD " & sFormat & " >"
                    sHTML2 = sHTML2 & sHTML
                    sHTML2 = sHTML2 & "</TD>"
                    sHTML2 = sHTML2 & "<TD  width=""20px"" " & sFormat & " >"
                    sHTML2 = sHTML2 & "<IMG Src=""CMSLayout.gif"" " & sOnClick & ">"
                    sHTML2 = sHTML2 & "</TD>"
                    sHTML2 = sHTML2 & "</TR>"
                Else
                    sHTML2 = sHTML2 & sHTML
                    sHTML2 = sHTML2 & "<TD  width=""20px"" " & sFormat & " >"
                    sHTML2 = sHTML2 & "<IMG Src=""CMSLayout.gif"" " & sOnClick & ">"
                    sHTML2 = sHTML2 & "</TD>"
                End If
            End If

            sHTML = sHTML2

        End If

        Return True
    End Function

    ''' <summary>
    ''' Overload without wfTR row markers.
    ''' </summary>
    Function sGetLayout(ByVal oInfo As ASPCMSInfo, ByVal lLayoutID As Integer, ByVal lSiteTypeClassID As Integer) As String
        Return sGetLayout(oInfo, lLayoutID, lSiteTypeClassID, False)
    End Function

    ''' <summary>
    ''' Returns the base markup of one layout: the stored CacheLayout when present, otherwise HTML
    ''' built from UserHTML or from the tdCMSLayoutContent cells. The markup still holds the
    ''' wfCacheDesignFormat and wfCacheDesignAction placeholders that sGetDesign replaces. Newly
    ''' built markup is written back to tdCMSLayouts.CacheLayout.
    ''' </summary>
    Function sGetLayout(ByVal oInfo As ASPCMSInfo, _
                        ByVal lLayoutID As Integer, _
                        ByVal lSiteTypeClassID As Integer, _
                        ByVal bSignTR As Boolean) As String
        Dim rsLayoutContent As Recordset
        Dim fsLayout As New FastString
        Dim sFormName As String
        Dim sEncType As String
        Dim sHTMLTag As String
        Dim sLayoutWidth As String
        Dim sLayoutHeight As String
        Dim bScrollbar As Boolean
        Dim lFormatID As Integer
        Dim lRow As Integer
        Dim sCacheLayout As String
        Dim sCacheUserHTML As String
        Dim lContentTypeBackground As Integer
        Dim sCacheRowLayout As String
        Dim bNoTR As Boolean
        Dim bCenterHorizontal As Boolean
        Dim sTableTags As String

        Dim BackgroundTag As String

        bCenterHorizontal = False

        Dim sTR As String = String.Empty

        'does cacheLayout exist?
        Try
            ' The first access for an uncached layout throws here and the catch fills both caches,
            ' which the reads below depend on; a cached empty CacheLayout falls through to a
            ' rebuild.
            sCacheLayout = mcolLayoutCacheLayout.Item("LayoutID_" & lLayoutID)
            If sCacheLayout <> "" Then
                Return sCacheLayout
            End If
        Catch ex As Exception
            mCacheLayout(oInfo, lLayoutID)
            mCacheSiteType(oInfo, lLayoutID)
        End Try

        sFormName = mcolLayoutFormName.Item("LayoutID_" & lLayoutID)
        sEncType = mcolLayoutFormEncType.Item("LayoutID_" & lLayoutID)
        bScrollbar = CBool(mcolLayoutScrollbar.Item("LayoutID_" & lLayoutID))
        sLayoutWidth = mcolLayoutWidth.Item("LayoutID_" & lLayoutID)
        sLayoutHeight = mcolLayoutHeight.Item("LayoutID_" & lLayoutID)
        lContentTypeBackground = CInt(mcolLayoutContentTypeBackground.Item("LayoutID_" & lLayoutID))

        sTableTags = CStr(mcolLayoutTableTags.Item("LayoutID_" & lLayoutID))
        sCacheUserHTML = mcolLayoutCacheUserHTML.Item("LayoutID_" & lLayoutID)
        sCacheRowLayout = mcolLayoutCacheRowLayout.Item("LayoutID_" & lLayoutID)

        bCenterHorizontal = CBool(mcolLayoutCenterHorizontal.Item("LayoutID_" & lLayoutID))
        ' Without a table (RowLayout "-1") the TABLE tag and its attributes are left out, while
        ' cells still get their TR tags and the layout background moves onto each TD.
        bNoTR = sCacheRowLayout = "-1"

        ' UserHTML replaces everything else: no form, table, scroll DIV or start and end comments
        ' are added around it.
        If sCacheUserHTML <> "" Then
            fsLayout.bAppend(sCacheUserHTML & vbCrLf)
            'The configured "UserHTML" (single column) is added insteaed of ContentTypeLayout
        Else
            If lContentTypeBackground <> 0 Then
                ' The background is left as a $Content:<id>$ marker, e.g. ContentTypeBackground 42
                ' gives background="$Content:42$".
                BackgroundTag = " background=""$Content:" & lContentTypeBackground & "$"" "
            Else
                BackgroundTag = ""
            End If

            ' Cells come ordered by row, then column, which the row-change test below relies on to
            ' open each TR once.
            rsLayoutContent = DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "*", "tdCMSLayoutContent", "LayoutID=" & lLayoutID, , "row,col")

            If bCenterHorizontal Then
                fsLayout.bAppend("<center>")
            End If

            fsLayout.bAppend(vbCrLf & "<!-- START Design:" & lLayoutID & "-->" & vbCrLf)
            If bScrollbar Then fsLayout.bAppend("<DIV Style=""{height:" & sLayoutHeight & ";width:" & sLayoutWidth & ";overflow:auto}"" >" & vbCrLf)

            ' The form is skipped when oInfo.bNoFormTag is set; its hidden inputs carry the layout
            ' ID, under a name built from the site type class, and the page call ID.
            If sFormName <> "" And Not oInfo.bNoFormTag Then
                If sEncType <> "" Then
                    sEncType = "EncType=""" & sEncType & """"
                End If
                fsLayout.bAppend("<FORM style=""margin:0"" Method=""POST""  ACTION=""" & oInfo.wfCacheDesignAction & """  Name=""" & sFormName & """  ID=""" & sFormName & """ " & sEncType & " >")
                fsLayout.bAppend("<INPUT Type=""HIDDEN"" ID=""FormSiteTypeClass" & lSiteTypeClassID & """ NAME=""FormSiteTypeClass" & lSiteTypeClassID & """ VALUE=""" & lLayoutID & """></INPUT>")
                fsLayout.bAppend("<INPUT Type=""HIDDEN"" ID=""PageCallID"" NAME=""PageCallID"" VALUE=""" & oInfo.wfCachePageCallID & """></INPUT>")
            End If

            ' Each table attribute is added only when the configured TableTags do not already
            ' contain its word, so configured values win. Cellspacing, cellpadding and border
            ' default to 0, and the class comes from the design format placeholder.
            If Not bNoTR Then
                If InStr(1, sTableTags, "CELLSPACING", False) = 0 Then
                    sTableTags = sTableTags & " CELLSPACING=""0"" "
                End If
                If InStr(1, sTableTags, "CELLPADDING", False) = 0 Then
                    sTableTags = sTableTags & " CELLPADDING=""0"" "
                End If
                If sLayoutHeight <> "" And InStr(1, sTableTags, " height", False) = 0 Then sTableTags = sTableTags & " height = """ & sLayoutHeight & """ "
                If sLayoutWidth <> "" And InStr(1, sTableTags, " width", False) = 0 Then sTableTags = sTableTags & " width = """ & sLayoutWidth & """ "
                If InStr(1, sTableTags, "Class", False) = 0 Then sTableTags = sTableTags & " " & oInfo.wfCacheDesignFormat & " "
                If InStr(1, sTableTags, "background", False) = 0 Then sTableTags = sTableTags & " " & BackgroundTag & " "
                If InStr(1, sTableTags, "border", False) = 0 Then sTableTags = sTableTags & " BORDER=0 "
                fsLayout.bAppend("<TABLE " & sTableTags & " >" & vbCrLf)

            End If

            Dim sTdTagAdditional As String

            Do Until rsLayoutContent.EOF
                ' sTdTagAdditional is rebuilt for every cell.
                sTdTagAdditional = ""
                If rsLayoutContent.Fields("Align").sValue <> "" Then
                    sTdTagAdditional = sTdTagAdditional & " Align=""" & rsLayoutContent.Fields("Align").sValue & """"
                End If
                If rsLayoutContent.Fields("valign").sValue <> "" Then
                    sTdTagAdditional = sTdTagAdditional & " valign=""" & rsLayoutContent.Fields("valign").sValue & """ "
                End If
                ' A change of Row closes the previous TR (none before the first row, since lRow
                ' starts at 0) and opens a new one; the first cell's align and valign also go onto
                ' that TR.
                If CInt(rsLayoutContent.Fields("Row").lValue) <> lRow Then
                    If lRow <> 0 Then
                        fsLayout.bAppend("</TR" & sTR & ">" & vbCrLf)
                    End If

                    ' With bSignTR each row carries " wfTR<row> ", repeated in its closing tag,
                    ' e.g. "<TR wfTR3 ...>" and "</TR wfTR3 >".
                    If bSignTR Then
                        sTR = " wfTR" & CInt(rsLayoutContent.Fields("Row").lValue) & " "
                    End If
                    fsLayout.bAppend("<TR" & sTR & sTdTagAdditional & " " & oInfo.wfCacheDesignFormat & ">" & vbCrLf)
                    lRow = CInt(rsLayoutContent.Fields("Row").lValue)
                End If

                ' TDTag is put in front of the align and valign attributes.
                If rsLayoutContent.Fields("TDTag").sValue <> "" Then
                    sTdTagAdditional = rsLayoutContent.Fields("TDTag").sValue & " " & sTdTagAdditional
                End If
                If rsLayoutContent.Fields("BGCOLOR").sValue <> "" Then
                    sTdTagAdditional = sTdTagAdditional & " BGCOLOR=""" & rsLayoutContent.Fields("BGCOLOR").sValue & """ "
                End If
                ' A colspan other than 1 takes precedence over Width. A numeric width is taken as
                ' a percentage, so "50" gives width="50%" while "120px" stays as written; rowspan
                ' and Height below follow the same rule.
                If rsLayoutContent.Fields("colspan").lValue <> 1 Then
                    sTdTagAdditional = sTdTagAdditional & " colspan=""" & CInt(rsLayoutContent.Fields("colspan").lValue) & """"
                ElseIf rsLayoutContent.Fields("Width").sValue <> "" Then
                    If IsNumeric(rsLayoutContent.Fields("Width").sValue) Then
                        sTdTagAdditional = sTdTagAdditional & " width=""" & rsLayoutContent.Fields("Width").sValue & "%"" "
                    Else
                        sTdTagAdditional = sTdTagAdditional & " width=""" & rsLayoutContent.Fields("Width").sValue & """ "
                    End If
                End If
                If rsLayoutContent.Fields("Rowspan").lValue <> 1 Then
                    sTdTagAdditional = sTdTagAdditional & " rowspan=""" & rsLayoutContent.Fields("Rowspan").sValue & """"
                ElseIf rsLayoutContent.Fields("Height").sValue <> "" Then
                    If IsNumeric(rsLayoutContent.Fields("Height").sValue) Then
                        sTdTagAdditional = sTdTagAdditional & " height=""" & rsLayoutContent.Fields("Height").sValue & "%"" "
                    Else
                        sTdTagAdditional = sTdTagAdditional & " height=""" & rsLayoutContent.Fields("Height").sValue & """ "
                    End If
                End If
                ' CellPedding is in centimetres with a comma decimal turned into a dot, e.g. "0,5"
                ' gives "PADDING:0.5cm;"; Border is appended as raw style text inside the same
                ' Style attribute.
                If rsLayoutContent.Fields("CellPedding").sValue <> "" Or rsLayoutContent.Fields("Border").sValue <> "" Then
                    sTdTagAdditional = sTdTagAdditional & " Style=' "
                    If rsLayoutContent.Fields("CellPedding").sValue <> "" Then
                        sTdTagAdditional = sTdTagAdditional & " PADDING:" & Replace(rsLayoutContent.Fields("CellPedding").sValue, ",", ".") & "cm;"
                    End If
                    If rsLayoutContent.Fields("Border").sValue <> "" Then
                        sTdTagAdditional = sTdTagAdditional & rsLayoutContent.Fields("Border").sValue
                    End If
                    sTdTagAdditional = sTdTagAdditional & " ' "

                End If
                ' Any "$BorderColor$" in the cell's attributes becomes the cell's BorderColor, or
                ' "black" when none is set.
                If rsLayoutContent.Fields("BorderColor").sValue <> "" Then
                    sTdTagAdditional = Replace(sTdTagAdditional, "$BorderColor$", rsLayoutContent.Fields("BorderColor").sValue)
                Else
                    sTdTagAdditional = Replace(sTdTagAdditional, "$BorderColor$", "black")
                End If
                sTdTagAdditional = sTdTagAdditional & " "
                lFormatID = rsLayoutContent.Fields("FormatID").lValue
                ' A cell FormatID overrides the design format placeholder; when there is no table,
                ' the layout background is put on every TD instead.
                If lFormatID <> 0 Then
                    If bNoTR Then
                        fsLayout.bAppend("<TD " & BackgroundTag & sTdTagAdditional & oInfo.oFormat.sGetFormat(oInfo, lFormatID) & ">")
                    Else
                        fsLayout.bAppend("<TD " & sTdTagAdditional & oInfo.oFormat.sGetFormat(oInfo, lFormatID) & ">")
                    End If
                Else
                    If bNoTR Then
                        fsLayout.bAppend("<TD " & BackgroundTag & sTdTagAdditional & oInfo.wfCacheDesignFormat & ">")
                    Else
                        fsLayout.bAppend("<TD " & sTdTagAdditional & oInfo.wfCacheDesignFormat & ">")
                    End If
                End If
                sHTMLTag = rsLayoutContent.Fields("Content").sValue
                fsLayout.bAppend(sHTMLTag)
                fsLayout.bAppend("</TD>" & vbCrLf)

                rsLayoutContent.MoveNext()
            Loop
            ' The last open row is closed after the loop; the closing tags then follow in the
            ' reverse order of their opening tags.
            If lRow <> 0 Then
                fsLayout.bAppend("</TR" & sTR & ">" & vbCrLf)
            End If

            If Not bNoTR Then fsLayout.bAppend("</TABLE>" & vbCrLf)
            If sFormName <> "" And Not oInfo.bNoFormTag Then fsLayout.bAppend("</FORM>" & vbCrLf)
            If bScrollbar Then fsLayout.bAppend("</DIV>" & vbCrLf)

            ' The end comment records the layout ID and the bNoTR flag converted to an integer.
            fsLayout.bAppend("<!-- END   Design:" & lLayoutID & "Menu:" & glCInt(bNoTR) & "-->" & vbCrLf)
        End If

        ' The markup is written to tdCMSLayouts.CacheLayout but not to mcolLayoutCacheLayout, so
        ' in this object a layout whose cached markup was empty is rebuilt on each sGetLayout
        ' call; sGetDesign's mcolDesigns cache limits how often that happens.
        sCacheLayout = fsLayout.sString
        DataMethods2.gbUpdateMemo(oInfo.oClientInfo, "tdCMSLayouts", "CacheLayout", sCacheLayout, "LayoutID=" & lLayoutID)
        Return sCacheLayout

    End Function

    ''' <summary>
    ''' Chooses an alternate layout by status. The layout's ModeStatusID names a status, and that
    ''' status's value is looked up as a mode of the original design in tdCMSLayoutLayouts, with
    ''' glGetAdditionalAlternativeMode as the fallback. The ID returned has been through
    ''' mCacheLayout, and lDesignMode comes back unchanged when ModeStatusID is 0 or nothing
    ''' matches.
    ''' </summary>
    Function mlGetAlternateLayoutID(ByVal oinfo As ASPCMSInfo, ByVal lDesignMode As Integer, ByVal lDesign As Integer) As Integer
        Dim lStatus As Integer = 0
        Dim lLayout As Integer = 0
        Dim sMode As String

        mCacheLayout(oinfo, lDesignMode)
        lStatus = mcolLayoutModeStatusID.Item("LayoutID_" & lDesignMode)

        If lStatus <> 0 Then
            sMode = String.Empty
            ' A temp_Status_ property, such as one set by the entity status pass, takes precedence
            ' over the status's current value.
            sMode = oinfo.oCMSInfos.sProp("temp_Status_" & lStatus, "")
            If sMode.Length = 0 Then
                sMode = ASPCMSFunctions.gsStatusGetValue(oinfo, lStatus)
            End If
            If sMode.Length > 0 Then
                ' The mode table is searched under the original lDesign, not under lDesignMode.
                lLayout = DataMethods.glGetDBValue(oinfo.oClientInfo, "ModeLayoutID", "tdCMSLayoutLayouts", "LayoutID=" & lDesign & " AND SiteTypeClassMode like " & gsStr2Sql(sMode))
                If lLayout <> 0 Then
                    lDesignMode = lLayout
                    mCacheLayout(oinfo, lDesignMode)
                End If
            End If

            ' Also reached when no status value was found, in which case the fallback receives an
            ' empty mode.
            If lLayout = 0 Then
                lLayout = ASPCMSFunctions.glGetAdditionalAlternativeMode(oinfo, lDesign, sMode, ASPCMSFunctions.wfEnumAlternativeMode.wfAlternativeLayout)
                If lLayout <> 0 Then
                    lDesignMode = lLayout
                    mCacheLayout(oinfo, lDesignMode)
                End If
            End If
        End If

        Return lDesignMode
    End Function

    ''' <summary>
    ''' Adds Class="&lt;class of lFormatID&gt;" to the opening tags of every style tag listed in
    ''' tdCMSStyles except TD, TR, TABLE, FONT and DIV. The HTML is returned unchanged when
    ''' gbDBExists reports nothing for StyleID in tdCMSFormatStyles.
    ''' </summary>
    Private Function sReplaceStyles(ByVal oInfo As ASPCMSInfo, ByVal sHTML As String, ByVal lFormatID As Integer) As String
        Dim rs As FastRecordset
        Dim sTag As String
        Dim sClass As String
        Dim oFormat As ASPCMSFormat
        Dim bReplace As Boolean
        Dim lPos As Integer

        If Not DataMethods.gbDBExists(oInfo.oClientInfo, "StyleID", "tdCMSFormatStyles") Then
            Return sHTML
        Else
            rs = DataMethods.gfrsGetFastRecordsetCache(oInfo.oClientInfo, "Upper(StyleTag)", "tdCMSStyles")
            sClass = String.Empty
            If Not rs.EOF Then
                oFormat = New ASPCMSFormat
                ' The class name is computed once, and only when there is at least one style tag.
                sClass = oFormat.sGetClassName(oInfo.oClientInfo, lFormatID)
                oFormat = Nothing
            End If
            sTag = String.Empty
            Do Until rs.EOF
                sTag = rs(0).sValue
                If sTag <> "TD" And sTag <> "TR" And sTag <> "TABLE" And sTag <> "FONT" And sTag <> "DIV" Then
                    bReplace = True
                    lPos = 1
                    Do While bReplace
                        ' lPos is the 1-based position of "<"; adding the tag length makes it the
                        ' 0-based index of the character after the tag name. For example, "<P>"
                        ' gives 1 + 1 = 2, where sHTML(2) is ">", so the insert yields '<P
                        ' Class="x">'. A tag already followed by " C" is left alone, and the
                        ' search continues from that index.
                        lPos = InStr(lPos, sHTML, "<" & sTag, True)
                        If lPos > 0 Then
                            lPos = lPos + sTag.Length
                            If sHTML(lPos) = ">" Or sHTML.Substring(lPos, 2) <> " C" Then
                                'replace class
                                sHTML = sHTML.Insert(lPos, " Class=""" & sClass & """")
                            End If
                        End If
                        bReplace = lPos > 0
                    Loop
                    ' lPos and bReplace are reset so the scan for the next tag starts over.
                    lPos = 0
                    bReplace = True

                End If

                rs.MoveNext()
            Loop
            Return sHTML
        End If
    End Function

End Class
