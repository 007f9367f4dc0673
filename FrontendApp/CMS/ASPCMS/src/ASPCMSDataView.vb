Option Strict Off
Option Explicit On 
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.DataViews
Imports dorrador.Sys.Xml
Imports dorrador.FrontendSystem.AspTools


''' <summary>
''' Builds a data view for a CMS page from request parameters and turns its rows into HTML.
''' goDataView assembles clauses, loads the data and removes rows the portal user may not read.
''' sReplaceContent then fills a layout from the current row, calling sDataviewDetail and
''' sReplaceLinkTarget after each field and mbAddModeInfo at the end.
''' </summary>
Public Class ASPCMSDataView

       ''' <summary>
       ''' Builds the view in this order: fields, additional clause fields, clauses merged from the
       ''' dynamic search XML, null-reference clauses on references, the free clause, and the stored
       ''' search history clause. It then records read and search history, sets paging and portal
       ''' user members, and raises the optional before-event. Only after that does it load the
       ''' data, log the SQL in view-data mode and apply read permissions. If the before-event fails
       ''' it returns Nothing, so callers must handle that. Any exception is rethrown as
       ''' wfAppException with the original message appended.
       ''' </summary>
       Public Function goDataView(ByVal oInfo As ASPCMSInfo, ByVal sDataView As String, _
                                  ByVal sFields As String, ByVal sAdditionalFields As String, _
                                  ByVal sAdditionalValues As String, _
                                  ByVal sSort As String, _
                                  ByVal sDynamicValues As String, _
                                  ByVal sNullReferenceType As String, ByVal sNullReferenceField As String, _
                                  ByVal sNullReferenceStatus As String, _
                                  ByVal lPage As Integer, ByVal lPageSize As Integer, _
                                  ByVal sEventParameter As String, ByVal lEventParameterStatus As Integer, _
                                  ByVal sFreeClause As String, _
                                  ByVal lEntitySearchHistoryStatusID As Integer, ByVal sEntitySearchHistory As String, _
                                  ByVal sEntitySetReadRecordHistory As String) As DataView
           Dim oDataView As New DataView
           Dim oDataClause As New DataClause
           Dim oReference As New DataViewReference
           Dim oTable As DataViewTable

           Dim oRecordset As Recordset
           Dim oEventObject As New DynamicObject
           '-------------------------------------------------------------------------------------

           Dim oNode As XmlNode, oXML As XmlDocument
           Dim sErrText As String = ""
           ' Both are filled only from the first additional field pair (index 0).
           ' sEventControlValue is later passed as the record to gbUpdateEntityRecordHistory, so
           ' it stays empty when that first pair has no name or no value.
           Dim sEventControlName As String = ""
           Dim sEventControlValue As String = ""

           Dim sDefaultSearchReference As String
           Dim sDefaultSearchValue As String
           Dim sCompareValue As String

           Dim lValue As Integer
           Dim sHistoryClause As String
           Dim bAddClause As Boolean
           Dim sNewHistory As String
           ' Becomes True only when an all-fields or all-string-fields search adds OR clauses. The
           ' search history then writes 0 instead of -1 into its And element.
           Dim bCMSClauseSet As Boolean

           Try
               '*** Dataview aufbereiten ************************************************
               '*** User Eingaben integrieren *******************************************
               Call oDataView.bInit(oInfo.oClientInfo, glCint(sDataView))
               oDataView.sDataViewLanguage = oInfo.sLanguage
               ' The "*" call puts every field of the view into it before the requested fields are
               ' added. The additional field names are added as data fields too, so the clause
               ' fields added below belong to the view.
               Call Sys.DataViews.DataViewTools.gbSetDataViewFieldsAll(oInfo.oClientInfo, oDataView, glCint(sDataView), "*")
               Call oDataView.bAddDataFields(oInfo.oClientInfo, sFields)
               Call oDataView.bAddDataFields(oInfo.oClientInfo, sAdditionalFields)
               '*** Additional Clausefelder integrieren ********************
               Dim aFieldNames() As String = Split(sAdditionalFields, ";")
               ' Names and values are paired by position. For example, fields "A;B" with values
               ' "1;2" give clause A=1 and clause B=2.
               Dim aFieldValues() As String = Split(sAdditionalValues, ";")
               Dim sFieldname1, sFieldValue1 As String
               Dim i As Integer

               ' An index missing from either array lands in the Catch and gives an empty name and
               ' value, and a pair with either part empty adds no clause. For example, names "A;B"
               ' with values "1" add only A=1.
               For i = 0 To aFieldNames.Length
                   Try
                       sFieldname1 = aFieldNames(i)
                       sFieldValue1 = aFieldValues(i)
                   Catch
                       sFieldname1 = ""
                       sFieldValue1 = ""
                   End Try

                   If Not String.IsNullOrEmpty(sFieldname1) AndAlso _
                       Not String.IsNullOrEmpty(sFieldValue1) Then

                       Call oDataView.bAddAdditionalClauseField(oInfo.oClientInfo, sFieldname1, sFieldValue1, 0)

                       ' Only index 0 feeds event routing. If the first name or value is empty,
                       ' the event control name and value stay empty even when later pairs are
                       ' set.
                       If i = 0 Then
                           'Für Eventrouting 1. Parameter Controlname 2=Wert
                           sEventControlName = sFieldname1
                           sEventControlValue = sFieldValue1
                       End If
                   End If

               Next

               ' An empty sort leaves the order field the view was initialised with.
               If Not String.IsNullOrEmpty(sSort) Then
                   oDataView.sOrderField = sSort
               End If


               ' sDynamicValues holds the search form as XML. When it fails to load, the raw text
               ' is logged in the Else branch, no dynamic clauses are added, and the view is still
               ' built.
               If Not String.IsNullOrEmpty(sDynamicValues) Then
                   oXML = New XmlDocument
                   If oXML.loadXML(sDynamicValues) Then
                       '*** User Daten Clauses mergen ***************************************
                       oRecordset = DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "*", "tsUserDataViewClauses", _
                                                                  "UserDataViewID=" & glCint(sDataView), "", "", PublicEnums.wfEnumDataSources.DB_Only)

                       ' Each flag is read from the first element of that name found anywhere in
                       ' the document. Both stay False when the element is missing.
                       Dim bCaseSensitiveSearch, bContainstype As Boolean
                       bCaseSensitiveSearch = False
                       bContainstype = False

                       If Not oXML.selectSingleNode("//*/" & "Matchcase") Is Nothing Then
                           bCaseSensitiveSearch = gbCBool(oXML.selectSingleNode("//*/" & "Matchcase").text)
                       End If
                       If Not oXML.selectSingleNode("//*/" & "MatchContains") Is Nothing Then
                           bContainstype = gbCBool(oXML.selectSingleNode("//*/" & "MatchContains").text)
                       End If

                       ' For each stored user clause of this data view, the loop looks for XML
                       ' elements named DataView_<DataViewName>_<FieldName>. For example, view
                       ' "Orders" with field "Total" matches element DataView_Orders_Total. At
                       ' most one clause is added per stored row.
                       Do While Not oRecordset.EOF()

                           Dim bCompare, bCompareValue As Boolean
                           bCompare = False
                           bCompareValue = False

                           sDefaultSearchReference = oRecordset.Item("FieldName").sValue

                           ' The lookup name uses "UserAttributes_" where the stored field name
                           ' contains "UserAttributes", matched case-insensitively.
                           sDefaultSearchReference = Replace(sDefaultSearchReference, "UserAttributes", "UserAttributes_", True)

                           ' Several matching elements may exist. The first non-empty one creates
                           ' the clause and sets its first value, and each later non-empty one
                           ' overwrites sCompareValue2 with its own first part.
                           For Each oNode In oXML.selectNodes("//*/" & "DataView_" & oRecordset.Item("DataViewName").sValue & "_" & sDefaultSearchReference)

                               If Not String.IsNullOrEmpty(oNode.text) Then

                                   ' "*" wildcards become "%". The changed text is written back
                                   ' into the XML node itself.
                                   oNode.text = Replace(oNode.text, "*", "%", True)

                                   ' One value can carry two parts separated by "$;$". For
                                   ' example, "10$;$20" yields "10" as the compare value and "20"
                                   ' as the second compare value.
                                   Dim aCompareValues() As String = Split(oNode.text, "$;$")
                                   ' The clause is created and initialised from the stored user
                                   ' clause only on the first non-empty match for this row. Later
                                   ' matches change the same object.
                                   If Not bCompare Then
                                       oDataClause = New DataClause
                                       Call oDataClause.bInitUserClause(oInfo.oClientInfo, oRecordset.Item("UserDataViewClauseID").lValue)
                                   End If

                                   ' These run for every matching element, and the Contains check
                                   ' comes second. So when both Matchcase and MatchContains are
                                   ' true, the clause ends up with Contains.
                                   If bCaseSensitiveSearch Then
                                       oDataClause.lCompareType = PublicEnums.wfEnumCompareTypes.Equal
                                   End If

                                   If bContainstype Then
                                       oDataClause.lCompareType = PublicEnums.wfEnumCompareTypes.Contains
                                   End If


                                   ' For date fields a leading "%" is removed. For example, form
                                   ' text "*5" becomes "%5" above and "5" here, and the other "%"
                                   ' signs stay.
                                   If oDataClause.lFieldType = PublicEnums.wfEnumFieldTypes.Date_Type Then
                                       Dim bPercent As Boolean = StringFunctions.Left(aCompareValues(0), 1) = "%"
                                       If bPercent Then
                                           sCompareValue = StringFunctions.Mid(aCompareValues(0), 2)
                                       Else
                                           sCompareValue = aCompareValues(0)
                                       End If
                                   Else
                                       sCompareValue = aCompareValues(0)
                                   End If

                                   ' A checkbox value "on" on a boolean field becomes "-1".
                                   ' sReplaceContent treats "-1" and "on" alike as checked.
                                   If (oDataClause.lFieldType = PublicEnums.wfEnumFieldTypes.Boolean_Type) AndAlso sCompareValue = "on" Then
                                       sCompareValue = "-1"
                                   End If

                                   ' bCompareValue records whether any non-empty value arrived for
                                   ' this row. Without one, the clause is not added even though it
                                   ' was created.
                                   If Not String.IsNullOrEmpty(sCompareValue) Then
                                       bCompareValue = True
                                   End If


                                   ' The first match sets the compare value. If "$;$" is present,
                                   ' the second part becomes sCompareValue2, with a leading "%"
                                   ' stripped for dates. Without a second part, aCompareValues(1)
                                   ' is out of range, the empty Catch swallows it, and
                                   ' sCompareValue2 keeps what bInitUserClause gave it.
                                   If Not bCompare Then
                                       oDataClause.sCompareValue = sCompareValue
                                       bCompare = True
                                       Dim bCheck As Boolean
                                       Try
                                           ' A non-empty second part alone is enough to keep the
                                           ' clause. For example, "$;$20" gives an empty first
                                           ' value and "20" as the second, and the clause is still
                                           ' added.
                                           bCheck = Not String.IsNullOrEmpty(aCompareValues(1))
                                           If bCheck Then
                                               bCompareValue = True
                                           End If

                                           Select Case oDataClause.lFieldType
                                               Case PublicEnums.wfEnumFieldTypes.Date_Type
                                                   bCheck = StringFunctions.Left(aCompareValues(1), 1) = "%"
                                                   If bCheck Then
                                                       oDataClause.sCompareValue2 = StringFunctions.Mid(aCompareValues(1), 2)
                                                   Else
                                                       oDataClause.sCompareValue2 = aCompareValues(1)
                                                   End If
                                               Case Else
                                                   oDataClause.sCompareValue2 = aCompareValues(1)
                                           End Select
                                       Catch
                                       End Try
                                   Else
                                       ' A later matching element contributes only its first part,
                                       ' and that part replaces the second compare value.
                                       oDataClause.sCompareValue2 = sCompareValue

                                   End If
                               End If

                           Next oNode
                           ' The clause is added only when a matching element existed and at least
                           ' one non-empty value was seen. Each clause is appended with no data
                           ' view name and -1 positions.
                           If bCompare AndAlso bCompareValue Then
                               Call oDataView.DataViewClauses.Add(oDataClause, "", -1, -1)
                           End If
                           oRecordset.MoveNext()
                       Loop
                       oRecordset.Close()

                       '*** Allfelder suche
                       For Each oNode In oXML.selectNodes("//*/" & "DataView_AllFields")

                           If Not String.IsNullOrEmpty(oNode.text) Then

                               oNode.text = Replace(oNode.text, "*", "%", True)

                               '*** Suche starten
                               oRecordset = DataMethods.grsGetDBRecordsetCache(oInfo.oClientInfo, "*", "tsUserDataViewClauses", _
                                                                               "UserDataViewID=" & glCint(sDataView), "", "", PublicEnums.wfEnumDataSources.DB_Only)
                               Do While Not oRecordset.EOF()
                                   oDataClause = New DataClause
                                   Call oDataClause.bInitUserClause(oInfo.oClientInfo, oRecordset.Item("UserDataViewClauseID").lValue)
                                   ' Stored clauses with clause type 0 never take part in the
                                   ' all-fields search.
                                   If Not oDataClause.lClauseType = 0 Then
                                       Dim bDateError As Boolean
                                       bDateError = False

                                       ' For date fields, text starting with "%" is stripped of
                                       ' it, converted to a date and back to a string. Otherwise
                                       ' the text is used as typed. If the result is not a date,
                                       ' that clause is dropped, so text such as "abc" adds no
                                       ' clause for date columns.
                                       If oDataClause.lFieldType = PublicEnums.wfEnumFieldTypes.Date_Type Then
                                           If StringFunctions.Left(oNode.text, 1) = "%" Then
                                               oDataClause.sCompareValue = DataTypeFunctions.gsCStr(DataTypeFunctions.gdtCDate(StringFunctions.Mid(oNode.text, 2)))
                                           Else
                                               oDataClause.sCompareValue = oNode.text
                                           End If

                                           If Not DataTypeFunctions.gbDate(oDataClause.sCompareValue) Then
                                               bDateError = True
                                           End If

                                       Else
                                           oDataClause.sCompareValue = oNode.text
                                       End If
                                       ' OR concat mode makes the all-fields clauses alternatives
                                       ' to one another, matching the text in any field.
                                       oDataClause.lConcatMode = PublicEnums.wfEnumConcatTypes.OR_Type

                                       If Not bDateError Then
                                           Call oDataView.DataViewClauses.Add(oDataClause, "", -1, -1)
                                           bCMSClauseSet = True
                                       End If
                                   End If

                                   oRecordset.MoveNext()
                               Loop
                               oRecordset.Close()

                           End If


                       Next oNode
                       '*** Allefelder searchstrings ************************************
                       For Each oNode In oXML.selectNodes("//*/" & "DataView_AllStringFields")

                           If Not String.IsNullOrEmpty(oNode.text) Then

                               oNode.text = Replace(oNode.text, "*", "%", True)

                               '*** Suche starten
                               oRecordset = DataMethods.grsGetDBRecordsetCache(oInfo.oClientInfo, "*", "tsUserDataViewClauses", _
                                                                               "UserDataViewID=" & glCint(sDataView), "", "", PublicEnums.wfEnumDataSources.DB_Only)
                               Do While Not oRecordset.EOF()
                                   oDataClause = New DataClause
                                   Call oDataClause.bInitUserClause(oInfo.oClientInfo, oRecordset.Item("UserDataViewClauseID").lValue)
                                   If Not oDataClause.lClauseType = 0 AndAlso oDataClause.lFieldType = PublicEnums.wfEnumFieldTypes.String_Type Then
                                       oDataClause.sCompareValue = oNode.text
                                       oDataClause.lConcatMode = PublicEnums.wfEnumConcatTypes.OR_Type
                                       Call oDataView.DataViewClauses.Add(oDataClause, "", -1, -1)
                                       bCMSClauseSet = True
                                   End If
                                   oRecordset.MoveNext()
                               Loop
                               oRecordset.Close()

                           End If

                       Next oNode


                   Else
                       ' The raw dynamic values are written to the system log, and the view is
                       ' still built without them.
                       Call oInfo.oClientInfo.LogSysEvent("CMS Fehler CMSDataview - ungültige Dynamicvalues:" & sDynamicValues)
                   End If
               End If


               '*** Nullreference Suche
               If Not String.IsNullOrEmpty(sNullReferenceType) AndAlso _
                   Not String.IsNullOrEmpty(sNullReferenceField) Then

                   ' For each reference whose view name equals sNullReferenceType, "View.Field" is
                   ' rewritten to "Table.Field" using the view table with that data view name. The
                   ' reference's extra clause then gets "(Table.Field is null or Table.Field=
                   ' status)", joined with AND when one already exists. For example, "Addr.State"
                   ' on table tAddr with status 3 adds "(tAddr.State is null or tAddr.State= 3)".
                   For Each oReference In oDataView.DataViewReferences
                       If oReference.sReferenceViewName = sNullReferenceType Then
                           Dim aFieldParts() As String = Split(sNullReferenceField, ".")
                           For Each oTable In oDataView.DataViewTables
                               If oTable.sDataViewName = aFieldParts(0) Then
                                   sNullReferenceField = oTable.sTableName & "." & aFieldParts(1)
                               End If
                           Next
                           sDefaultSearchValue = "(" & sNullReferenceField & " is null or " & _
                                                       sNullReferenceField & "= $1$)"
                           ' The status text goes into the clause as-is, with no conversion or
                           ' quoting, so it must already be valid clause text.
                           sDefaultSearchValue = Replace(sDefaultSearchValue, "$1$", sNullReferenceStatus, True)
                           If Not String.IsNullOrEmpty(oReference.sAdditionalClause) Then
                               oReference.sAdditionalClause = oReference.sAdditionalClause & " AND "
                           End If
                           oReference.sAdditionalClause = oReference.sAdditionalClause & sDefaultSearchValue
                       End If
                   Next
               End If

               ' The portal login user name wins, and the client's current user is used only when
               ' it is empty. This value fills $User$ in the free and reference clauses and is
               ' stored with the search history.
               Dim sUser As String
               sUser = oInfo.oCMSInfos.sProp("Login_UserName", "")
               If String.IsNullOrEmpty(sUser) Then sUser = oInfo.oClientInfo.oClientProperties.sCurrentUser

               'FreeClause Ersetzungen
               If Not String.IsNullOrEmpty(sFreeClause) Then
                   ' The two identical passes mean placeholders that appear only after the first
                   ' replacement are replaced as well.
                   sFreeClause = oInfo.oSite.sReplaceCMSInfo(oInfo, sFreeClause)
                   sFreeClause = oInfo.oSite.sReplaceCMSInfo(oInfo, sFreeClause)
                   ' These three placeholders are replaced with values passed through gsStr2Sql,
                   ' and the finished text is added as one extra clause field.
                   sFreeClause = Replace(sFreeClause, "$User$", DataTools.gsStr2Sql(sUser), True)
                   sFreeClause = Replace(sFreeClause, "$Language$", DataTools.gsStr2Sql(oInfo.sLanguage), True)
                   sFreeClause = Replace(sFreeClause, "$CacheClientID$", DataTools.gsStr2Sql(oInfo.oClientInfo.sClientID), True)
                   Call oDataView.bAddAdditionalClauseField(oInfo.oClientInfo, sFreeClause)

               End If


               '*** History Clause Prüfungen ********************************************
               If Not lEntitySearchHistoryStatusID = 0 Then
                   lValue = ASPCMSFunctions.glStatusGetValue(oInfo, lEntitySearchHistoryStatusID)
                   If Not DataMethods.gbDBExists(oInfo.oClientInfo, "SearchID", "tsEntitySearchHistory", _
                                    "EntityName=" & DataTools.gsStr2Sql(sEntitySearchHistory) & _
                                    " AND SearchID=" & lValue, PublicEnums.wfEnumDataSources.DB_Only) Then
                       lValue = DataMethods.glGetDBValue(oInfo.oClientInfo, "max(SearchID)", "tsEntitySearchHistory", _
                                                    "EntityName=" & DataTools.gsStr2Sql(sEntitySearchHistory), 0, PublicEnums.wfEnumDataSources.DB_Only)
                   End If

                   sHistoryClause = BusinessTasks.Base.General.BaseTools.gsSearchHistory(oInfo.oClientInfo, sEntitySearchHistory, lValue)
                   ' gsSearchHistory returns "OK;" followed by the clause on success. For example,
                   ' "OK;State=1" adds "State=1", and "OK;" alone adds nothing. Any other result
                   ' is treated as error text: it goes to the error list and the log, and the view
                   ' is still returned.
                   If StringFunctions.Left(sHistoryClause, 3) = "OK;" Then
                       sHistoryClause = StringFunctions.Mid(sHistoryClause, 4)
                       If Not sHistoryClause = "" Then
                           Call oDataView.bAddAdditionalClauseField(oInfo.oClientInfo, sHistoryClause)
                       End If
                   Else
                       Call oInfo.oClientInfo.oErrors.bAdd(0, sHistoryClause, "", PublicEnums.wfEnumErrorTypes.Error_Type, 0)
                       Call oInfo.oClientInfo.LogSysEvent("CMS Fehler CMSDataview - Entity HistoryClause:" & sHistoryClause)
                   End If

               End If
               ' Marks the record named by the first additional field value as read for the given
               ' entity.
               If Not String.IsNullOrEmpty(sEntitySetReadRecordHistory) Then
                   Call BusinessTasks.Base.General.BaseTools.gbUpdateEntityRecordHistory(oInfo.oClientInfo, sEntitySetReadRecordHistory, sEventControlValue, False)
               End If

               '*** Searchsites History mitschreiben *********************************
               If Not String.IsNullOrEmpty(sEntitySearchHistory) Then
                   bAddClause = False
                   sNewHistory = "<Search>"
                   sNewHistory = sNewHistory & "<And>"
                   If bCMSClauseSet Then
                       sNewHistory = sNewHistory & "0"
                   Else
                       sNewHistory = sNewHistory & "-1"
                   End If
                   sNewHistory = sNewHistory & "</And>"
                   For Each oDataClause In oDataView.DataViewClauses
                       If oDataClause.sDataViewName = sEntitySearchHistory Then
                           lValue = DataMethods.glGetDBValue(oInfo.oClientInfo, "EntityViewIndex", "tsEntityViews", _
                                                                       "EntityName=" & DataTools.gsStr2Sql(sEntitySearchHistory) & _
                                                                       " and SearchField like " & DataTools.gsStr2Sql(oDataClause.sFieldName), 0, PublicEnums.wfEnumDataSources.DB_Primary)
                           If Not lValue = 0 Then
                               sNewHistory = sNewHistory & "<View" & lValue & ">"
                               sNewHistory = sNewHistory & XmlFunctions.gsXMLEncode(oDataClause.sCompareValue)
                               sNewHistory = sNewHistory & "</View" & lValue & ">"
                               bAddClause = True
                           End If
                       End If
                   Next
                   sNewHistory = sNewHistory & "</Search>"
                   If bAddClause Then
                       Call BusinessTasks.Base.General.BaseTools.gbUpdateEntitySearchHistory(oInfo.oClientInfo, sEntitySearchHistory, sNewHistory, sUser)
                   End If
               End If

               '*** Attribute setzen
               oDataView.lPage = lPage
               ' The portal account values from the CMS infos are copied into the view's user
               ' members under a "Portal_" prefix. Missing values are copied as empty strings.
               oDataView.lPageSize = lPageSize
               oDataView.oUserMembers.Prop("Portal_AccountType") = oInfo.oCMSInfos.sProp("AccountType", "")
               oDataView.oUserMembers.Prop("Portal_AccountID") = oInfo.oCMSInfos.sProp("AccountID", "")
               oDataView.oUserMembers.Prop("Portal_AccountSubID") = oInfo.oCMSInfos.sProp("AccountSubID", "")
               oDataView.oUserMembers.Prop("Portal_AddressSubType") = oInfo.oCMSInfos.sProp("AddressSubType", "")
               oDataView.oUserMembers.Prop("Portal_AddressSubID") = oInfo.oCMSInfos.sProp("AddressSubID", "")
               oDataView.oUserMembers.Prop("Portal_Login_ClientID") = oInfo.oCMSInfos.sProp("Login_ClientID", "")
               oDataView.oUserMembers.Prop("Portal_Login_UserName") = oInfo.oCMSInfos.sProp("Login_UserName", "")

               Dim sLinkFormat As String = oInfo.oFormat.sGetFont(oInfo, oInfo.lCurrentFormatID)
               ' Double quotes in the font markup are replaced with oInfo.wfRealQuot before the
               ' markup is stored as the Portal_LinkFormat member.
               sLinkFormat = Replace(sLinkFormat, Chr(34), oInfo.wfRealQuot, False)
               oDataView.oUserMembers.Prop("Portal_LinkFormat") = sLinkFormat

               ' The view member named by sEventParameter gets the status value, and the event
               ' object hands both CMSInfo and the view to the handler. A failed before-event
               ' records the error and returns Nothing before any data is loaded.
               If Not String.IsNullOrEmpty(sEventParameter) Then
                   oDataView.oUserMembers.Prop(sEventParameter) = ASPCMSFunctions.gsStatusGetValue(oInfo, lEventParameterStatus)
                   oEventObject.Prop("CMSInfo") = oInfo
                   oEventObject.Prop("Dataview") = oDataView
                   If Not Sys.Main.SysEvents.gbRaiseBeforeEventObject(oInfo.oClientInfo, "CMSDataview", sEventParameter, _
                       ASPCMSFunctions.gsStatusGetValue(oInfo, lEventParameterStatus), _
                       oEventObject, sErrText) Then
                       Call oInfo.oClientInfo.oErrors.bAdd(0, sErrText, "", PublicEnums.wfEnumErrorTypes.Error_Type, 0)
                       Call oInfo.oClientInfo.LogSysEvent("CMS Fehler gbRaiseBeforeEventObject CMSDataview-EventParameter:" & sErrText)
                       Return Nothing
                   End If

               End If

               ' $User$ and $Language$ are substituted in every reference clause, including the
               ' null-reference clauses added above, just before the data is read.
               For Each oReference In oDataView.DataViewReferences
                   oReference.sAdditionalClause = Replace(oReference.sAdditionalClause, "$User$", DataTools.gsStr2Sql(sUser), True)
                   oReference.sAdditionalClause = Replace(oReference.sAdditionalClause, "$Language$", DataTools.gsStr2Sql(oInfo.sLanguage), True)
               Next

               ' Loads rsData. In CMS_ViewData mode the SQL is rebuilt from the view's field,
               ' table, clause and order parts, logged, and stored in the CMS property
               ' TEMP_Dataview_SQL_<view id>.
               Call DataViewMethods.gbGetDataViewData(oInfo.oClientInfo, oDataView)
               If oInfo.lMode = PublicEnums.wfEnumCMSModes.CMS_ViewData Then
                   Dim sSqlFields, sSqlTables, sSqlClause, sSqlOrder, sSql As String
                   sSqlFields = Sys.DataViews.DataViewTools.gsGetDataViewDBFields(oInfo.oClientInfo, oDataView)
                   sSqlTables = Sys.DataViews.DataViewTools.gsGetDataViewDBTables(oInfo.oClientInfo, oDataView)
                   sSqlClause = Sys.DataViews.DataViewTools.gsGetDataViewDBClause(oInfo.oClientInfo, oDataView)
                   sSqlOrder = Sys.DataViews.DataViewTools.gsGetDataViewDBOrder(oInfo.oClientInfo, oDataView)
                   sSql = "SELECT " & sSqlFields & " FROM " & sSqlTables & " WHERE " & sSqlClause
                   If Not String.IsNullOrEmpty(sSqlOrder) Then
                       sSql = sSql & " ORDER BY " & sSqlOrder
                   End If
                   oInfo.oClientInfo.LogSysEvent("Dataview:" & sDataView & " - " & sSql)
                   oInfo.oCMSInfos.Prop("TEMP_Dataview_SQL_" & sDataView) = sSql
               End If
               ' Runs after loading and changes rsData in place; its return value is not used.
               ' When it ends, the recordset is back on its first row, or empty.
               Call mbCheckPermission(oInfo, oDataView)


               Return oDataView
           Catch ex As Exception

               Throw New wfAppException("Fehler beim Bestimmen des Dataview:" & ex.Message)
           End Try


       End Function

       ''' <summary>
       ''' The same as the full overload, with menu mode 0.
       ''' </summary>
       Public Overloads Function sReplaceContent(ByVal oInfo As ASPCMSInfo, ByVal sSourceLayout As String, _
                                                   ByVal oDataView As DataView, _
                                                   ByVal lDetailSite As Integer, ByVal lDetailGroupID As Integer, _
                                                   ByVal sEntity As String, ByVal sEntityRecordID As String) As String

           Return sReplaceContent(oInfo, sSourceLayout, oDataView, _
                                  lDetailSite, lDetailGroupID, _
                                  sEntity, sEntityRecordID, 0)

       End Function
       ''' <summary>
       ''' For each view field, every placeholder form for that field is replaced with the value of
       ''' rsData's current row. The record is not moved here, so the caller positions rsData. After
       ''' all fields, CurrentFormatFont is replaced and the edit-mode wrapper is tried. Exceptions
       ''' are rethrown as wfAppException.
       ''' </summary>
       Public Overloads Function sReplaceContent(ByVal oInfo As ASPCMSInfo, ByVal sSourceLayout As String, _
                                           ByVal oDataView As DataView, _
                                           ByVal lDetailSite As Integer, ByVal lDetailGroupID As Integer, _
                                           ByVal sEntity As String, ByVal sEntityRecordID As String, _
                                           ByVal lMenuMode As Integer _
                                                ) As String
           Dim sNewLayout As String
           Dim oField As DataViewField
           Dim oRS As Sys.Data.Field
           Dim sOriginalValue As String
           Dim sTempLayout As String

           Dim sHTML As String

           Try
               '*** Eintragen der Feldinhalte *********        
               sNewLayout = sSourceLayout

               For Each oField In oDataView.DataViewFields

                   ' At EOF only $DataView_V_F$ becomes "&nbsp;" and $DataViewLink_V_F$ becomes
                   ' empty. The OPTION, checkbox, Plain_, HTML_, RealHTML_, Input_ and URL_ forms
                   ' stay in the layout.
                   If Not oDataView.rsData.EOF Then
                       ' Recordset columns are named <DataViewName>_<FieldName>, the same pairing
                       ' the placeholders use.
                       oRS = oDataView.rsData.Fields(oField.sDataViewName & "_" & oField.sFieldName)
                       'Zahlenformatierung
                       If oField.lFieldType = PublicEnums.wfEnumFieldTypes.Number_Type Then
                           ' Number fields are formatted with 2 decimals before any substitution.
                           sTempLayout = DataTypeFunctions.gsFormatNumber(oRS.cValue, 2)
                       Else
                           sTempLayout = oRS.sValue
                       End If
                       ' The value is saved before the &nbsp;, line-break and quote changes, so
                       ' the Input_ and URL_ forms get the unaltered text.
                       sOriginalValue = sTempLayout
                       ' An empty value or a single space becomes "&nbsp;".
                       If String.IsNullOrEmpty(sTempLayout) OrElse sTempLayout = " " Then sTempLayout = "&nbsp;"
                       sTempLayout = Replace(sTempLayout, vbCrLf, oInfo.wfRealCrLf, True)
                       '" im value einfügen
                       sTempLayout = Replace(sTempLayout, Chr(34), oInfo.wfRealQuot, True)

                       ' An option whose VALUE equals the field value becomes SELECTED. For
                       ' example, value "3" turns `<OPTION $DataView_V_F$ VALUE="3"` into `<OPTION
                       ' VALUE="3"  SELECTED `. The next line then strips the placeholder from the
                       ' remaining options, so this order must stay.
                       sNewLayout = Replace(sNewLayout, "<OPTION $" & "DataView_" & oField.sDataViewName & "_" & oField.sFieldName & "$" & " VALUE=" & Chr(34) & sTempLayout & Chr(34), "<OPTION VALUE=" & Chr(34) & sTempLayout & Chr(34) & "  SELECTED ", False)
                       sNewLayout = Replace(sNewLayout, "<OPTION $" & "DataView_" & oField.sDataViewName & "_" & oField.sFieldName & "$", "<OPTION ", False)
                       'SelectedFeld setzen
                       If sTempLayout = "-1" OrElse sTempLayout = "on" Then
                           sNewLayout = Replace(sNewLayout, "Type=" & Chr(34) & "Checkbox" & Chr(34) & " $" & "DataView_" & oField.sDataViewName & "_" & oField.sFieldName & "$", " Type=" & Chr(34) & "Checkbox" & Chr(34) & " Checked ", False)
                       Else
                           sNewLayout = Replace(sNewLayout, "Type=" & Chr(34) & "Checkbox" & Chr(34) & " $" & "DataView_" & oField.sDataViewName & "_" & oField.sFieldName & "$", " Type=" & Chr(34) & "Checkbox" & Chr(34) & " ", False)
                       End If


                       'wurschtigkeit Feld
                       sNewLayout = Replace(sNewLayout, "$" & "Plain_DataView_" & oField.sDataViewName & "_" & oField.sFieldName & "$", ASPCMSFunctions.gsConvert2Plain(sTempLayout), False)
                       ' The HTML_ and RealHTML_ forms are built from the display value, which
                       ' already contains the &nbsp;, line-break and quote substitutions.
                       sNewLayout = Replace(sNewLayout, "$" & "HTML_DataView_" & oField.sDataViewName & "_" & oField.sFieldName & "$", ASPCMSFunctions.gsConvert2HTML(sTempLayout), False)
                       sNewLayout = Replace(sNewLayout, "$" & "RealHTML_DataView_" & oField.sDataViewName & "_" & oField.sFieldName & "$", ASPCMSFunctions.gsConvert2RealHTML(sTempLayout), False)
                       sNewLayout = Replace(sNewLayout, "$" & "Input_DataView_" & oField.sDataViewName & "_" & oField.sFieldName & "$", sOriginalValue, False)
                       ' The URL_ form is the original value, URL-encoded.
                       sNewLayout = Replace(sNewLayout, "$" & "URL_DataView_" & oField.sDataViewName & "_" & oField.sFieldName & "$", ToolFunctions.gsEncodeStringURL(sOriginalValue), False)

                       'echter Feldinhalt
                       sNewLayout = Replace(sNewLayout, "$" & "DataView_" & oField.sDataViewName & "_" & oField.sFieldName & "$", sTempLayout, False)
                       ' The link form builds a CMS link from the display value to the given
                       ' detail site and group, in the current format.
                       sNewLayout = Replace(sNewLayout, "$" & "DataViewLink_" & oField.sDataViewName & "_" & oField.sFieldName & "$", ASPCMSFunctions.gsGetLink(oInfo, sTempLayout, lDetailSite, lDetailGroupID, oInfo.lCurrentFormatID), False)
                       ' Both helpers scan the whole layout again after each field that has data.
                       sNewLayout = sDataviewDetail(oInfo, sNewLayout, lDetailGroupID, lDetailSite)
                       sNewLayout = sReplaceLinkTarget(oInfo, sNewLayout)
                   Else

                       'keine Daten
                       sNewLayout = Replace(sNewLayout, "$" & "DataView_" & oField.sDataViewName & "_" & oField.sFieldName & "$", "&nbsp;", False)
                       sNewLayout = Replace(sNewLayout, "$" & "DataViewLink_" & oField.sDataViewName & "_" & oField.sFieldName & "$", "", False)
                   End If
               Next oField
               ' The current format's font markup is substituted once, after all fields.
               sNewLayout = Replace(sNewLayout, "$" & "CurrentFormatFont" & "$", oInfo.oFormat.sGetFont(oInfo, oInfo.lCurrentFormatID), False)

               ' A record id such as "View.Field" is looked up as column "View_Field". Any
               ' failure, such as a missing column or EOF, is swallowed, and the layout is then
               ' returned without the edit wrapper.
               Try
                   Call mbAddModeInfo(oInfo, sNewLayout, _
                                      sEntity, _
                                      oDataView.rsData.Item(Replace(sEntityRecordID, ".", "_", True)).sValue, _
                                      lMenuMode)
               Catch
               End Try
               sHTML = sNewLayout

               Return sHTML
           Catch ex As Exception
               Throw New wfAppException("Fehler beim Ersetzen des Inhalts:" & ex.Message)
           End Try
       End Function

       ''' <summary>
       ''' Walks every row. For each field whose table has bCMSPermissions, the row's
       ''' PK_&lt;DataViewName&gt; value is checked for read permission on the table's entity. A
       ''' failed check resets that field to its reset value. The row is deleted when the last
       ''' permission-controlled field checked for it fails.
       ''' </summary>
       Private Function mbCheckPermission(ByVal oInfo As ASPCMSInfo, ByVal oDataView As DataView) As Boolean
           Dim bDeleted As Boolean
           Dim oField As DataViewField
           Dim oTable As DataViewTable
           Dim ovntValue As Object

           Try
               ' A recordset at both BOF and EOF is empty and is left untouched.
               If Not (oDataView.rsData.EOF And oDataView.rsData.BOF) Then

                   oDataView.rsData.MoveFirst()

                   Do While Not oDataView.rsData.EOF

                       bDeleted = False
                       For Each oField In oDataView.DataViewFields
                           ' The table is looked up by the field's data view name. A field whose
                           ' view has no table entry throws, and that exception is rethrown
                           ' wrapped.
                           oTable = DirectCast(oDataView.DataViewTables.Item(oField.sDataViewName), DataViewTable)
                           If oTable.bCMSPermissions Then
                               ' Permission is checked per field, so a table with several fields
                               ' has the same key checked once per field.
                               ovntValue = oDataView.rsData.Fields("PK_" & oField.sDataViewName).value
                               If Not ASPCMSFunctions.gbCheckPermission(oInfo, glCint(ovntValue), oTable.lEntityID, _
                                       BusinessTasks.CMS.CMSPermissions.Permission.wfEmumCMSRights.CMSPermission_Read) Then

                                   oDataView.rsData.Fields(oField.sNameRecordSet).Value = oField.vntResetValue
                                   bDeleted = True

                               Else
                                   bDeleted = False
                               End If
                           End If
                       Next

                       If bDeleted Then
                           oDataView.rsData.Delete()
                       End If

                       ' The cursor moves on after the row has been handled, including a row that
                       ' was just deleted.
                       If Not oDataView.rsData.EOF Then
                           oDataView.rsData.movenext()
                       End If

                   Loop
                   ' Returns the cursor to the first row so sReplaceContent starts at the top.
                   oDataView.rsData.movefirst()
               End If
               Return True
           Catch ex As Exception
               Throw New wfAppException("Fehler beim Prüfen der Berechtigungen (Dataview):" & ex.Message)
           End Try

       End Function

       ''' <summary>
       ''' Turns entity-encoded links into quoted ones, for example href=&amp;quot;a.aspx&amp;quot;
       ''' into href="a.aspx". Positions come from the unchanged input, while replacements
       ''' accumulate in the return value. Each replacement changes every identical occurrence.
       ''' </summary>
       Public Function sReplaceLinkTarget(ByVal oInfo As ASPCMSInfo, ByVal sHTML As String) As String
           Dim iFrom As Integer
           Dim iStart As Integer
           Dim sNewHTML As String
           Dim bHref As Boolean


           sReplaceLinkTarget = sHTML
           iFrom = 1

           Do Until bHref

               ' The search resumes at the closing &quot; of the previous match. It stops when no
               ' further href=&quot; is found or no closing &quot; follows it.
               iStart = InStr(iFrom, sHTML, "href=&quot;", False)
               If iStart > 0 Then
                   iFrom = InStr(iStart + Len("href=&quot;"), sHTML, "&quot;", True)
                   If iFrom = 0 Then Exit Do
                   sNewHTML = Mid(sHTML, iStart + Len("href=&quot;"), iFrom - iStart - Len("href=&quot;"))
                   sReplaceLinkTarget = Replace(sReplaceLinkTarget, _
                                                "href=&quot;" & sNewHTML & "&quot;", _
                                                "href=" & Chr(34) & sNewHTML & Chr(34), False)
               Else
                   bHref = True
               End If

           Loop

       End Function
       ''' <summary>
       ''' Replaces tokens "$DataView_Detail;site;group$" and
       ''' "$DataView_Detail;site;group;siteStatus;groupStatus$" with gsActionCMS links. In the long
       ''' form, the link status is set before the link is built and cleared afterwards. A bare
       ''' $DataView_Detail$ is replaced at the end with the link for lSiteID and lGroupID.
       ''' </summary>
       Public Function sDataviewDetail(ByVal oInfo As ASPCMSInfo, ByVal sHTML As String, ByVal lGroupID As Integer, ByVal lSiteID As Integer) As String
           Dim iFrom As Integer
           Dim iStart As Integer
           Dim sCMSLinkInfo As String
           Dim bDataViewDetail As Boolean
           Dim aLinkInfo() As String
           Dim lDataViewDetailID As Integer
           Dim lDetailGroupID As Integer
           Dim lGroupParamStatusID As Integer
           Dim lSiteParamStatusID As Integer

           sDataviewDetail = sHTML
           iFrom = 1
           Do Until bDataViewDetail

               ' *** Suchen des Anfangs****************************************
               iStart = InStr(iFrom, sHTML, "$DataView_Detail", True)
               If iStart > 0 Then
                   ' *** Ende suchen ********************************************
                   iFrom = InStr(iStart + Len("$DataView_Detail"), sHTML, "$", True)

                   ' *** Nachricht extrahieren **********************************
                   sCMSLinkInfo = Mid(sHTML, iStart + Len("$DataView_Detail"), iFrom - iStart - Len("$DataView_Detail"))

                   '*** Informationen aufsplitten**************************************'
                   lSiteParamStatusID = 0
                   lGroupParamStatusID = 0
                   ' A short token has no parts 3 and 4. The index error is swallowed, and both
                   ' status ids stay 0, which selects the short form below.
                   Try
                       aLinkInfo = Split(sCMSLinkInfo, ";")
                       lDataViewDetailID = glCint(aLinkInfo(1))
                       lDetailGroupID = glCint(aLinkInfo(2))

                       lSiteParamStatusID = glCint(aLinkInfo(3))
                       lGroupParamStatusID = glCint(aLinkInfo(4))
                   Catch ex As Exception
                   End Try

                   aLinkInfo = Split(sCMSLinkInfo, ";")

                   'Eigenen Link parametrisieren
				If Not lSiteParamStatusID = 0 Then Call ASPCMSFunctions.gStatusLinkSet(oInfo, 0, "", lSiteParamStatusID, lGroupParamStatusID)

                   If lSiteParamStatusID = 0 Then
                       ' The token is rebuilt from the parsed integers, so it is replaced only
                       ' when written in that exact form; a token such as ";012;3" stays
                       ' unchanged.
                       sHTML = Replace(sHTML, "$DataView_Detail;" & lDataViewDetailID & ";" & lDetailGroupID & "$", _
                                                          ASPCMSFunctions.gsActionCMS(oInfo, lDataViewDetailID, lDetailGroupID), False)
                   Else
                       sHTML = Replace(sHTML, "$DataView_Detail;" & lDataViewDetailID & ";" & lDetailGroupID & ";" & lSiteParamStatusID & ";" & lGroupParamStatusID & "$", _
                                                          ASPCMSFunctions.gsActionCMS(oInfo, lDataViewDetailID, lDetailGroupID), False)
                   End If

                   If Not lSiteParamStatusID = 0 Then Call ASPCMSFunctions.gStatusLinkClear(oInfo)

               Else
                   bDataViewDetail = True
               End If
           Loop

           sHTML = Replace(sHTML, "$DataView_Detail$", ASPCMSFunctions.gsActionCMS(oInfo, lSiteID, lGroupID), False)

           Return sHTML
       End Function

       ''' <summary>
       ''' Wraps the layout, passed by reference, with a clickable edit image that opens the
       ''' entity's edit command. It needs a portal login client id, an entity and a record id, and
       ''' returns False when any is empty. Only the CMS_Edit and CMS_Add modes change sHTML, and
       ''' every other case returns True.
       ''' </summary>
       Private Function mbAddModeInfo(ByVal oInfo As ASPCMSInfo, ByRef sHTML As String, _
                                      ByVal sEntity As String, ByVal sEntityRecord As String, _
                                      ByVal lMenuMode As Integer) As Boolean
           Dim sNewHTML As String = ""
           Dim sEditLink As String
           Dim sEditFile As String
           Dim sFormat As String

           If String.IsNullOrEmpty(oInfo.oCMSInfos.sProp("Login_ClientID", "")) OrElse _
               String.IsNullOrEmpty(sEntity) OrElse _
               String.IsNullOrEmpty(sEntityRecord) Then Return False

           If oInfo.lMode = PublicEnums.wfEnumCMSModes.CMS_Edit OrElse oInfo.lMode = PublicEnums.wfEnumCMSModes.CMS_Add Then
               ' The window script include and the msClientID and msWebPageRoot variables are
               ' added only while TEMP_EditMode is 0, and the property is then set to -1.
               If oInfo.oCMSInfos.lProp("TEMP_EditMode", 0) = 0 Then
                   Call ASPCMSFunctions.gbAddScriptInclude(oInfo, "/IE50/js/wfWindow.js")
                   oInfo.sASPInclude = oInfo.sASPInclude & "<SCRIPT LANGUAGE=" & Chr(34) & "JavaScript" & Chr(34) & "> "
                   oInfo.sASPInclude = oInfo.sASPInclude & "var msClientID='" & oInfo.oCMSInfos.sProp("Login_ClientID", "") & "';"
                   oInfo.sASPInclude = oInfo.sASPInclude & "var msWebPageRoot='" & oInfo.oClientInfo.sWebPageRoot & "';"
                   oInfo.sASPInclude = oInfo.sASPInclude & "</SCRIPT>"
                   oInfo.oCMSInfos.Prop("TEMP_EditMode") = -1
               End If

               sEditFile = DataMethods.gsGetDBValue(oInfo.oClientInfo, "DefaultEditCmd", "tsEntities", _
                                                    "EntityName=" & DataTools.gsStr2Sql(sEntity), "", PublicEnums.wfEnumDataSources.DB_Primary)

               ' The link is the web root, "/IE50/" and the entity's DefaultEditCmd, followed by
               ' ClientID and RecordID. "$1" in the command is replaced with the record id, and
               ' ".asp?" becomes ".aspx?". For example, "Edit.asp?E=X" becomes
               ' ".../IE50/Edit.aspx?E=X&ClientID=...&RecordID=7".
               sEditLink = oInfo.wfCacheWebPageRoot & "/IE50/" & sEditFile & "&ClientID=" & _
                           oInfo.oCMSInfos.sProp("Login_ClientID", "") & "&RecordID=" & sEntityRecord
               sEditLink = Replace(sEditLink, "$1", sEntityRecord, True)
               sEditLink = Replace(sEditLink, ".asp?", ".aspx?", True)
               sEditLink = " Onclick=" & Chr(34) & "gOpenWindow(" & Chr(39) & sEditLink & _
                           Chr(39) & "," & Chr(39) & sEntity & Chr(39) & ",true); " & Chr(34) & " "

               sFormat = oInfo.oFormat.sGetFormat(oInfo, oInfo.lCurrentFormatID)

               ' A layout ending in "0-->" plus a line break is wrapped in its own full-size
               ' table, with the edit image in a 20px cell on the right. Otherwise, menu mode 0
               ' emits a row with a content cell and an image cell, so the layout must already sit
               ' inside a table. Any other menu mode puts an image row marked wfTR0 before the
               ' content.
               If StringFunctions.Right(sHTML, 4 + Len(vbCrLf)) = "0-->" & vbCrLf Then
                   sNewHTML = sNewHTML & "<TABLE BORDER=0 CELLSPACING=0 CELLPADDING=0 " & sFormat & " height=100% width=100% >"
                   sNewHTML = sNewHTML & "<TR  " & sFormat & " >"
                   sNewHTML = sNewHTML & "<TD width=100% " & sFormat & " >"
                   sNewHTML = sNewHTML & sHTML
                   sNewHTML = sNewHTML & "</TD>"
                   sNewHTML = sNewHTML & "<TD  width=" & Chr(34) & "20px" & Chr(34) & " " & sFormat & " >"
                   sNewHTML = sNewHTML & "<IMG Src=" & Chr(34) & "CMSEdit.gif" & Chr(34) & " " & sEditLink & ">"
                   sNewHTML = sNewHTML & "</TD>"
                   sNewHTML = sNewHTML & "</TR>"
                   sNewHTML = sNewHTML & "</TABLE>"
               Else
                   If lMenuMode = 0 Then
                       sNewHTML = sNewHTML & "<TR " & sFormat & " >"
                       sNewHTML = sNewHTML & "<TD " & sFormat & " >"
                       sNewHTML = sNewHTML & sHTML
                       sNewHTML = sNewHTML & "</TD>"
                       sNewHTML = sNewHTML & "<TD  width=" & Chr(34) & "20px" & Chr(34) & " " & sFormat & " >"
                       sNewHTML = sNewHTML & "<IMG Src=" & Chr(34) & "CMSEdit.gif" & Chr(34) & " " & sEditLink & ">"
                       sNewHTML = sNewHTML & "</TD>"
                       sNewHTML = sNewHTML & "</TR>"
                   Else
                       sNewHTML = sNewHTML & "<TR wfTR0 " & sFormat & " >"
                       sNewHTML = sNewHTML & "<TD  width=" & Chr(34) & "20px" & Chr(34) & " " & sFormat & " >"
                       sNewHTML = sNewHTML & "<IMG Src=" & Chr(34) & "CMSEdit.gif" & Chr(34) & " " & sEditLink & ">"
                       sNewHTML = sNewHTML & "</TD>"
                       sNewHTML = sNewHTML & "</TR wfTR0 >"
                       sNewHTML = sNewHTML & sHTML

                   End If

               End If

               sHTML = sNewHTML
           End If

           Return True
       End Function

   End Class
