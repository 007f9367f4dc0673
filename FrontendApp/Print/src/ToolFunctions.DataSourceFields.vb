' Helps build and resolve print-form placeholders written as "$Name,Param$". Private helpers pull
' placeholder names or whole tokens out of a text and strip control keywords from a
' semicolon-separated field list. grsGetDataViewData loads every field of a dataview into a
' Recordset, optionally capped to a first page. grsGetDataSourceFieldNames picks a source from the
' order type: a report object, a user dataview, or reminder SQL. It reads that source's columns
' into an empty recordset shaped like tdPrintFormsActions, one row per insertable placeholder,
' with an ID, a description, the placeholder text and an optional hint.
Imports dorrador.Sys
Imports NB = dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.DataViews
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface
Imports dorrador.Sys.Documents
Imports dorrador.Sys.Crm
Imports ASPPDF

Partial Public Class ToolFunctions
#Region "Datacode functions"
    ''' <summary>
    ''' Returns the names inside each "$...$" pair, joined by ";", with everything from the first
    ''' comma on dropped. Pairs are taken left to right: after a pair closes, the function recurses
    ''' on the text behind the closing "$". Example: "a $X,1$ b $Y$" gives sTemp "X,1", cut to "X",
    ''' and the recursion on " b $Y$" returns "Y", so the result is "X;Y".
    ''' </summary>
    Private Shared Function msGetFieldDataCodes(ByVal sText As String) As String
        Dim iPos1 As Integer
        Dim iPos2 As Integer
        Dim iPos3 As Integer
        Dim sTemp As String
        Dim sTemp2 As String
        msGetFieldDataCodes = ""
        iPos1 = InStr(1, sText, "$")

        ' Text without any "$" has no placeholder, so the result is empty.
        If iPos1 = 0 Then
            msGetFieldDataCodes = ""
            Exit Function
        End If
        iPos2 = InStr(iPos1 + 1, sText, "$")
        ' A lone opening "$" with no partner ends the scan, and that trailing part adds nothing.
        If iPos2 <> 0 Then
            sTemp = Mid(sText, iPos1 + 1, iPos2 - iPos1 - 1)
        Else
            msGetFieldDataCodes = ""
            Exit Function
        End If

        iPos3 = InStr(1, sTemp, ",")
        If iPos3 > 0 Then
            sTemp = Left(sTemp, iPos3 - 1)
        End If

        If Len(sText) > iPos2 Then
            sTemp2 = msGetFieldDataCodes(Mid(sText, iPos2 + 1))
            ' The separator is only added when the recursion found more, so the result never ends
            ' in ";".
            msGetFieldDataCodes = sTemp & IIf(sTemp2 = "", "", ";" & sTemp2)
        Else
            ' The return value is still "" at this point, so only sTemp is returned, without a
            ' separator.
            msGetFieldDataCodes = IIf(msGetFieldDataCodes = "", "", ";") & sTemp
        End If
    End Function

    ''' <summary>
    ''' Works like msGetFieldDataCodes but returns whole tokens, dollar signs and parameters
    ''' included, such as "$A,0$;$B,1$". The exact tokens "$TRA$" and "$TRE$" are dropped. Because
    ''' the whole token is compared, "$TRA,1$" would be kept.
    ''' </summary>
    Private Shared Function msGetFieldActions(ByVal sText As String) As String
        Dim iPos1 As Integer
        Dim iPos2 As Integer
        Dim sTemp As String
        Dim sTemp2 As String
        msGetFieldActions = ""
        iPos1 = InStr(1, sText, "$")

        If iPos1 = 0 Then
            msGetFieldActions = ""
            Exit Function
        End If
        iPos2 = InStr(iPos1 + 1, sText, "$")
        If iPos2 <> 0 Then
            ' Mid starts at the opening "$" and its length includes both signs, so the token keeps
            ' its delimiters.
            sTemp = Mid(sText, iPos1, iPos2 - iPos1 + 1)
        Else
            msGetFieldActions = ""
            Exit Function
        End If

        If Len(sText) > iPos2 Then
            sTemp2 = msGetFieldActions(Mid(sText, iPos2 + 1))
            ' A dropped token passes the recursion's result through unchanged. Example:
            ' "$TRA$$A,0$" yields "$A,0$".
            If sTemp <> "$TRA$" And sTemp <> "$TRE$" Then
                msGetFieldActions = sTemp & IIf(sTemp2 = "", "", ";" & sTemp2)
            Else
                msGetFieldActions = sTemp2
            End If
        Else
            If sTemp <> "$TRA$" And sTemp <> "$TRE$" Then
                msGetFieldActions = IIf(msGetFieldActions = "", "", ";") & sTemp
            End If
        End If
    End Function

    ''' <summary>
    ''' Removes control keywords from a field list so that only data field names remain. Matching is
    ''' by substring and case-sensitive, so a keyword embedded in a longer name is also cut out.
    ''' Emptied entries leave doubled separators, which are collapsed once afterwards.
    ''' </summary>
    Private Shared Function msRemoveFunctionalCodes(ByVal sFields As String) As String
        msRemoveFunctionalCodes = sFields
        msRemoveFunctionalCodes = Replace(msRemoveFunctionalCodes, "MoveNext", "")
        msRemoveFunctionalCodes = Replace(msRemoveFunctionalCodes, "MovePrevious", "")
        msRemoveFunctionalCodes = Replace(msRemoveFunctionalCodes, "MoveFirst", "")
        msRemoveFunctionalCodes = Replace(msRemoveFunctionalCodes, "MoveLast", "")
        msRemoveFunctionalCodes = Replace(msRemoveFunctionalCodes, "ReOrder", "")
        msRemoveFunctionalCodes = Replace(msRemoveFunctionalCodes, "ReGroup", "")
        msRemoveFunctionalCodes = Replace(msRemoveFunctionalCodes, "MAKEPAGEBREAKBEFORE", "")
        msRemoveFunctionalCodes = Replace(msRemoveFunctionalCodes, "COUNTER", "")
        msRemoveFunctionalCodes = Replace(msRemoveFunctionalCodes, ";;", ";")
        ' Only a leading separator is stripped here; a trailing one is left in place.
        If Left(msRemoveFunctionalCodes, 1) = ";" Then msRemoveFunctionalCodes = Mid(msRemoveFunctionalCodes, 2)
    End Function
#End Region

#Region "Datafield functions"

    ''' <summary>
    ''' Convenience overload that passes 0 as the record limit, so no page size is forced.
    ''' </summary>
    Public Shared Function grsGetDataViewData(ByVal oClientInfo As ClientInfo, ByVal lDataView As Integer, Optional ByVal lMemberID As Integer = 0) As Recordset
        Return grsGetDataViewData(oClientInfo, lDataView, lMemberID, 0)
    End Function

    ''' <summary>
    ''' Initialises the dataview, selects all its fields with "*", and returns its rsData. A failed
    ''' load is logged but does not stop the return, so callers must cope with whatever rsData
    ''' holds.
    ''' </summary>
    Public Shared Function grsGetDataViewData(ByVal oClientInfo As ClientInfo, ByVal lDataView As Integer, ByVal lMemberID As Integer, ByVal lMaxRecords As Integer) As Recordset
        Dim oDV As dorrador.Sys.DataViews.DataView = New dorrador.Sys.DataViews.DataView()
        Dim oField As DataViewField = New DataViewField()
        Dim oDVM As DataViewMethods = New DataViewMethods()
        Dim oDvt As DataViewTools = New DataViewTools()

        oDV.bInit(oClientInfo, lDataView)

        ' Paging is only forced when the caller asks for a limit and the view has no page size of
        ' its own. Page 1 of size lMaxRecords then yields at most that many rows.
        If lMaxRecords > 0 AndAlso oDV.lPageSize = 0 Then
            ' Limitiation is set outside
            oDV.lPageSize = lMaxRecords
            oDV.lPage = 1
        End If

        ' "*" selects every field of the view before the data is fetched.
        DataViewTools.gbSetDataViewFieldsAll(oClientInfo, oDV, lDataView, "*")

        Try
            If Not dorrador.Sys.DataViews.DataViewMethods.gbGetDataViewData(oClientInfo, oDV) Then
                oClientInfo.LogSysEvent("Error getting DataViewData in printing")
            End If

            Return oDV.rsData

        Catch ex As Exception

            ' After an exception the field selection and the load are tried once more. If that
            ' retry throws too, the message of the first exception is logged, not the second.
            Try
                DataViewTools.gbSetDataViewFieldsAll(oClientInfo, oDV, lDataView, "*")
                If Not dorrador.Sys.DataViews.DataViewMethods.gbGetDataViewData(oClientInfo, oDV) Then
                    oClientInfo.LogSysEvent("Error getting DataViewData in printing")
                End If
            Catch ex2 As Exception
                oClientInfo.LogSysEvent("grsGetDataViewData" & StringFunctions.vbCrLf & ex.Message)
            End Try
            Return oDV.rsData
        End Try

    End Function

    ' Get all datafields to insert in a print form
    Public Shared Function grsGetDataSourceFieldNames(ByVal oClientInfo As ClientInfo _
                                                    , ByVal sReportID As String _
                                                    , Optional ByVal lCurrGroupID As Integer = 0 _
                                                    , Optional ByVal sParams As String = "" _
                                                    , Optional ByVal sCurrOrderType As String = "" _
                                                    , Optional ByVal lCurrMemberType As Integer = -1) As Recordset
        Dim lDataSource As Integer
        Dim lDataView As Integer
        Dim oReport As dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
        Dim rs As Recordset
        Dim co As dorrador.Sys.Tools.Collection
        Dim oDataView As dorrador.Sys.DataViews.DataView = New DataView
        Dim oField As DataViewField = New DataViewField
        Dim oDVM As DataViewMethods = New DataViewMethods
        Dim oDvt As DataViewTools = New DataViewTools
        Dim oDynObj As DynamicObject
        Dim oFItem As clsRptFooterItem
        Dim oHItem As clsRptHeader
        Dim iSeq As Integer
        Dim oRptFooter As clsRptFooter
        Dim sRptFooterPrivateItems As String = ""
        Dim rsNew As Recordset
        Dim sExtPath As String
        Dim sObjName As String
        Dim sClientParams As String
        Dim sCurrDVName As String

        sExtPath = ""
        grsGetDataSourceFieldNames = Nothing
        Try
            ' The order type picks the source. Blank, "CustomReports" and "Report" read a custom
            ' report definition, and "Reminder" builds reminder SQL. Any other value leaves the
            ' preset Nothing as the result.
            Select Case sCurrOrderType
                Case "", "CustomReports", "Report"
                    ' Custom report
                    lDataSource = DataMethods.glGetDBValue(oClientInfo _
                            , "DataSourceType" _
                            , "tdCustomReports" _
                            , "ReportID=" & DataTools.gsStr2Sql(sReportID))
                    ' The report's DataSourceType chooses between a report object and a user
                    ' dataview. Other values also return Nothing.
                    Select Case lDataSource
                        Case Sys.Data.PublicEnums.wfEnumReportDS.ReportingID
                            Dim sReportingPage As String
                            Dim sBusComp As String
                            Dim sBusTask As String
                            Dim sBusTaskFull As String

                            ' The report's ReportingPage name keys three lookups in
                            ' tsReportingPage, all read from the tsdef data source.
                            sReportingPage = DataMethods.gsGetDBValue(oClientInfo, "ReportingPage", "tdCustomReports", "ReportID=" & DataTools.gsStr2Sql(sReportID))

                            ' in der tsReportingPage nachsehen
                            sBusComp = DataMethods.gsGetDBValue(oClientInfo, "BusinessComponent", "tsReportingPage", "ReportingName=" & DataTools.gsStr2Sql(sReportingPage), "", Sys.Data.PublicEnums.wfEnumDataSources.tsdef)
                            sBusTask = DataMethods.gsGetDBValue(oClientInfo, "BusinessTask", "tsReportingPage", "ReportingName=" & DataTools.gsStr2Sql(sReportingPage), "", Sys.Data.PublicEnums.wfEnumDataSources.tsdef)
                            sBusTaskFull = DataMethods.gsGetDBValue(oClientInfo, "BusinessTaskFullName", "tsReportingPage", "ReportingName=" & DataTools.gsStr2Sql(sReportingPage), "", Sys.Data.PublicEnums.wfEnumDataSources.tsdef)


                            ' Resolves the report class name. A blank component falls back to the
                            ' standard report, and a stored full name wins. Otherwise a "wfRpt"
                            ' prefix is stripped case-insensitively: component "wfRptSales" with
                            ' task "SalesReport" gives
                            ' "dorrador.BusinessTasks.Reporting.Sales.SalesReport".
                            If sBusComp = "" Then
                                sBusComp = "wfRptStandard"
                                sBusTask = "dorrador.BusinessTasks.Reporting.Standard.StdReport"
                            ElseIf sBusTaskFull <> "" Then
                                sBusTask = sBusTaskFull
                            ElseIf LCase(Left(sBusComp, 5)) = "wfrpt" Then
                                sBusTask = "dorrador.BusinessTasks.Reporting." & Mid(sBusComp, 6) & "." & sBusTask
                            Else
                                sBusTask = "dorrador.BusinessTasks.Reporting." & sBusComp & "." & sBusTask
                            End If

                            ' The report is created from the component and the resolved task name
                            ' and is then used only through the IRptInterface members.
                            oReport = CreateObject(sBusComp, sBusTask)

                            ' An explicit sParams wins. Otherwise the client's stored
                            ' "ReportParams" value is used, defaulting to "".
                            If sParams = "" Then
                                sClientParams = ClientValues.gsGetClientValue(oClientInfo, "ReportParams", "")
                            Else
                                sClientParams = sParams
                            End If
                            rs = oReport.grsGetRptBody(oClientInfo, sClientParams, -1)

                            ' "WHERE 0=1" returns no rows but gives the column layout of
                            ' tdPrintFormsActions. Rows for the list are then added to it in
                            ' memory.
                            rsNew = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdPrintFormsActions WHERE 0=1")
                            Dim k As Integer

                            rs.MoveFirst()
                            ' Field entries are only built when the report body has at least one
                            ' row. An empty body gives a single notice row instead.
                            If Not rs.EOF Then

                                With rs
                                    For k = 0 To .Fields.Count() - 1
                                        ' Columns whose name contains "hidden" or "Entity" are not
                                        ' offered. The "hidden" test passes False, which selects a
                                        ' binary, case-sensitive comparison.
                                        If InStr(1, .Fields(k).Name, "hidden", False) = 0 And InStr(1, .Fields(k).Name, "Entity") = 0 Then
                                            rsNew.AddNew()
                                            ' The ID follows the column index, so skipped columns
                                            ' leave gaps. With column 1 hidden out of four, the
                                            ' IDs are 150, 152 and 153.
                                            rsNew("Actionid").Value = 150 + k
                                            ' An unnamed column is addressed by its index. Column
                                            ' 3 gives the description "Feld(3)" and the
                                            ' placeholder "$3,0$".
                                            If .Fields(k).Name = "" Then
                                                rsNew("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Feld") & "(" & DataTypeFunctions.gsCStr(k) & ")"
                                                rsNew("ActionText").Value = "$" & DataTypeFunctions.gsCStr(k) & ",0$"
                                            ElseIf InStr(1, .Fields(k).Name, "rptGroup") > 0 Then
                                                lCurrGroupID = lCurrGroupID + 1
                                                rsNew("ActionDesc").Value = Replace(DataTypeFunctions.gsCStr(.Fields(k).Name), "rptGroup", "Gruppentitel-")
                                                rsNew("ActionText").Value = "$" & DataTypeFunctions.gsCStr(.Fields(k).Name) & ",0$"
                                                rsNew("ActionInfoText").Value = Dictionary.gsTranslate(oClientInfo, "Hinweis: Fügen Sie diesen Befehl in eine gesonderte Zeile unterhalb der Überschrift-Zeile ein.")
                                            Else
                                                ' The header is fetched again for every normal
                                                ' column. Its items are indexed by the running
                                                ' counter lCurrGroupID, which starts at the caller's
                                                ' value (default 0).
                                                oHItem = oReport.goGetRptHeader(oClientInfo, sClientParams)
                                                If oHItem Is Nothing Then
                                                    rsNew("ActionDesc").Value = .Fields(k).Name
                                                Else
                                                    ' A failing item lookup, such as an index past the
                                                    ' end, is swallowed, and the row keeps no
                                                    ' description.
                                                    Try
                                                        rsNew("ActionDesc").Value = DataTypeFunctions.gsCStr(oHItem.gcolGetItems()(lCurrGroupID).sDesc)
                                                    Catch
                                                    End Try
                                                End If
                                                rsNew("ActionText").Value = "$" & .Fields(k).Name & ",0$"
                                            End If
                                            rsNew("Edition").Value = "*"
                                            lCurrGroupID = lCurrGroupID + 1

                                        End If
                                    Next k
                                    ' After the columns, three fixed entries are appended: report
                                    ' caption (997), selection (998) and a free user command
                                    ' (999).
                                    rsNew.AddNew()
                                    rsNew("Actionid").Value = 997
                                    rsNew("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Berichtskopf")
                                    rsNew("ActionText").Value = "$REPORTCAPTION,0$"
                                    rsNew("ActionInfoText").Value = Dictionary.gsTranslate(oClientInfo, "Kopf des Berichts.")

                                    rsNew.AddNew()
                                    rsNew("Actionid").Value = 998
                                    rsNew("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Auswahl")
                                    rsNew("ActionText").Value = "$REPORTSELECTION,0$"
                                    rsNew("ActionInfoText").Value = Dictionary.gsTranslate(oClientInfo, "Zeigt die gemachten Einschränkugen des Berichts.")

                                    rsNew.AddNew()
                                    rsNew("Actionid").Value = 999
                                    rsNew("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Benutzer-Befehl")
                                    rsNew("ActionText").Value = "$DataCode,0$"
                                    rsNew("ActionInfoText").Value = Dictionary.gsTranslate(oClientInfo, "Hinweis: Fügen Sie in einem solchen Feld beliebigen Text oder DataCodes ein.")

                                    ' Group footer items become entries 171, 172 and so on. Their
                                    ' placeholder refers to the item by 1-based position, for
                                    ' example "$RPTGROUPFOOTER,1$".
                                    oRptFooter = oReport.goGetRptGroupFooter(oClientInfo, sClientParams, sRptFooterPrivateItems)
                                    iSeq = 1
                                    If Not oRptFooter Is Nothing Then
                                        If oRptFooter.gcolGetItems.Count > 0 Then
                                            For Each oFItem In oRptFooter.gcolGetItems
                                                rsNew.AddNew()
                                                rsNew("Actionid").Value = 170 + iSeq
                                                If oFItem.sName = "" Then
                                                    rsNew("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Gruppenfuß-Feld") & "(" & DataTypeFunctions.gsCStr(iSeq) & ")"
                                                Else
                                                    ' A named footer item shows as "name,description";
                                                    ' an unnamed one shows a numbered generic label.
                                                    rsNew("ActionDesc").Value = oFItem.sName & "," & oFItem.sDesc
                                                End If
                                                rsNew("ActionText").Value = "$RPTGROUPFOOTER," & DataTypeFunctions.gsCStr(iSeq) & "$"
                                                rsNew("Edition").Value = "*"
                                                iSeq = iSeq + 1
                                            Next oFItem
                                        End If
                                    End If
                                    oRptFooter = Nothing

                                    ' Report footer items follow the same pattern with IDs from
                                    ' 191 and "$RPTFOOTER,n$" placeholders. iSeq restarts at 1 for
                                    ' them.
                                    oRptFooter = oReport.goGetRptFooter(oClientInfo, sClientParams, sRptFooterPrivateItems)
                                    iSeq = 1
                                    If Not oRptFooter Is Nothing Then
                                        If oRptFooter.gcolGetItems.Count > 0 Then
                                            For Each oFItem In oRptFooter.gcolGetItems
                                                rsNew.AddNew()
                                                rsNew("Actionid").Value = 190 + iSeq
                                                If oFItem.sName = "" Then
                                                    rsNew("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Berichtsfuß-Feld") & "(" & DataTypeFunctions.gsCStr(iSeq) & ")"
                                                Else
                                                    rsNew("ActionDesc").Value = oFItem.sName & "," & oFItem.sDesc
                                                End If
                                                rsNew("ActionText").Value = "$RPTFOOTER," & DataTypeFunctions.gsCStr(iSeq) & "$"
                                                rsNew("Edition").Value = "*"
                                                iSeq = iSeq + 1
                                            Next oFItem
                                        End If
                                    End If
                                    oRptFooter = Nothing

                                End With
                            Else
                                ' no records in datasource
                                rsNew.AddNew()
                                ' The loop never ran on this path, so k is still 0 and the notice
                                ' row gets ID 150 and an empty placeholder.
                                rsNew("Actionid").Value = 150 + k
                                rsNew("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Sorry, there are no fields in current datasource.")
                                rsNew("ActionText").Value = ""
                            End If
                            ' The list is rewound so the caller starts reading at its first entry.
                            rsNew.MoveFirst()
                            grsGetDataSourceFieldNames = rsNew

                            ' The report body is only closed on this path, after the list has been
                            ' built from its column names.
                            rs.Close()
                            oReport = Nothing

                        Case Sys.Data.PublicEnums.wfEnumReportDS.DataView
                            ' Datasource is a dataview
                            lDataView = DataMethods.glGetDBValue(oClientInfo _
                                , "UserDataViewID" _
                                , "tdCustomReports" _
                                , "ReportID=" & DataTools.gsStr2Sql(sReportID))

                            oDataView.bInit(oClientInfo, lDataView)
                            ' Each returned item carries the properties DVName, FieldName,
                            ' FieldDesc and DVDesc, which are read below.
                            co = DataViewTools.gcolGetUserDataViewFieldsAll(oClientInfo, lDataView, "*")

                            rsNew = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdPrintFormsActions WHERE 0=1")

                            ' A non-zero lCurrGroupID selects one table of the view by its 1-based
                            ' position, and only that table's fields are listed. 0 lists the fields of
                            ' all tables.
                            If lCurrGroupID <> 0 Then
                                sCurrDVName = oDataView.DataViewTables(lCurrGroupID - 1).sDataViewName
                            End If
                            ' i counts only the rows actually added, so IDs run without gaps from
                            ' 151.
                            Dim i As Integer
                            i = 1
                            ' The notice row is only written when no collection comes back. An
                            ' empty collection yields an empty list.
                            If Not co Is Nothing Then
                                If co.Count > 0 Then
                                    For Each oDynObj In co
                                        ' With lCurrGroupID at 0, every field passes whatever
                                        ' sCurrDVName holds.
                                        If oDynObj.sProp("DVName", "") = sCurrDVName Or lCurrGroupID = 0 Then
                                            rsNew.AddNew()
                                            rsNew("Actionid").Value = 150 + i
                                            rsNew("ActionDesc").Value = oDynObj.sProp("FieldDesc", "")
                                            ' The placeholder joins the view and field names.
                                            ' DVName "Orders" with FieldName "Amount" gives
                                            ' "$Orders_Amount,0$".
                                            rsNew("ActionText").Value = "$" & oDynObj.sProp("DVName", "") & "_" & oDynObj.sProp("FieldName", "") & "," & DataTypeFunctions.gsCStr(0) & "$"
                                            rsNew("ActionInfoText").Value = oDynObj.sProp("DVDesc", "")
                                            rsNew("Edition").Value = "*"
                                            i = i + 1
                                        End If
                                    Next
                                End If

                            Else
                                ' no records in DataView
                                rsNew.AddNew()
                                ' i is still 1 here, so the notice row gets ID 151.
                                rsNew("Actionid").Value = 150 + i
                                rsNew("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Sorry, there are no fields in current dataview.")
                                rsNew("ActionText").Value = ""
                            End If
                            rsNew.MoveFirst()
                            grsGetDataSourceFieldNames = rsNew
                    End Select

                Case "Reminder"
                    Dim lReminderID As Integer
                    Dim sSQL As String
                    ' For reminders, sReportID holds the numeric reminder ID.
                    lReminderID = DataTypeFunctions.glCInt(sReportID)
                    ' Member type 99 lists the fields of the reminder's item lines. Any other
                    ' value, including the default -1, lists the reminder header.
                    If lCurrMemberType <> 99 Then
                        ' Header query. Remainder is invoiced minus paid, and RemainderComplete
                        ' adds interest and fee. Invoiced 100, paid 40, interest 2 and fee 5 give
                        ' 60 and 67. ReminderDueDate is the process date plus the level's payment
                        ' period.
                        sSQL = "SELECT tdReminderBatches.ProcessDate, tdReminderBatches.UserName, tdCustomers.CustomerNumber" _
                        & ",tdReminderResults.LevelID, Name1, Name2, Street, Street2, Country, PostalCode, City, tdAddresses.FormOfAddress" _
                        & ", tdReminderTexts.GeneralFormOfAddress, Title, Prolog, Epilog, tdReminderResults.CurrUnit, tdReminderResults.SumInvoiced-tdReminderResults.SumPayed AS Remainder" _
                        & ", tdReminderResults.SumInterest, tdReminderResults.ReminderFee" _
                        & ", tdReminderResults.SumInvoiced-tdReminderResults.SumPayed+tdReminderResults.SumInterest+tdReminderResults.ReminderFee AS RemainderComplete" _
                        & ", tdAddresses.Language, tdReminderConditions.InterestRate" _
                        & ",  tdReminderBatches.ProcessDate + tdReminderLevels.PaymentPeriod AS ReminderDueDate " _
                        & ",  tdReminderBatches.IncomingPaymentsDate " _
                        & " FROM tdReminderResults INNER JOIN tdReminderBatches ON tdReminderResults.BatchID=tdReminderBatches.BatchID  INNER JOIN tdCustomers ON tdCustomers.CustomerID=tdReminderResults.CustomerID " _
                        & " INNER JOIN tdAddresses ON tdAddresses.AddressID=tdCustomers.AddressID " _
                        & " LEFT JOIN tdReminderTexts ON (tdReminderTexts.LevelID=tdReminderResults.LevelID AND tdReminderTexts.Language=tdAddresses.Language)" _
                        & " LEFT JOIN tdReminderLevels ON tdReminderLevels.LevelID=tdReminderResults.LevelID " _
                        & " LEFT JOIN tdReminderConditions ON tdReminderConditions.ConditionID=tdReminderLevels.ReminderCondition " _
                        & " WHERE tdReminderResults.ReminderID=" & lReminderID
                    Else
                        ' Line-item query. hiddenBalance holds invoiced minus paid minus cash
                        ' discount and is kept out of the list by the "hidden" filter, while
                        ' Balance is an empty text column that is listed. Rows are ordered by
                        ' highest reminder level first, then by due date and item number.
                        sSQL = "SELECT CONVERT(VARCHAR, tdReminderResultsPos.ReminderLevel) AS ReminderLevel, tdReminderResultsPos.DueDate, tdReminderResultsPos.InterestDays" _
                        & ", tdReminderResultsPos.Invoiced, tdReminderResultsPos.Payed, tdOpenItemsDebtMain.OpenItemNr, tdOpenItemsDebtSub.DocumentDate" _
                        & ", tdOpenItemsDebtMain.SumInvoiced-tdOpenItemsDebtMain.SumPayed-tdOpenItemsDebtMain.SumCashDiscount AS hiddenBalance, CONVERT(VARCHAR, NULL) AS Balance" _
                        & ",  tdReminderResultsPos.Interest, tdReminderResultsPos.DocumentNr, tdReminderConditions.InterestRate AS InterestRatePos " _
                        & " FROM tdReminderResultsPos INNER JOIN tdOpenItemsDebtMain ON tdOpenItemsDebtMain.OpenItemID=tdReminderResultsPos.OpenItemID " _
                        & " INNER JOIN tdOpenItemsDebtSub ON tdOpenItemsDebtSub.OpenItemSubID=tdReminderResultsPos.OpenItemSubID " _
                        & " LEFT JOIN tdReminderLevels ON tdReminderLevels.LevelID=tdReminderResultsPos.ReminderLevel " _
                        & " LEFT JOIN tdReminderConditions ON tdReminderConditions.ConditionID=tdReminderLevels.ReminderCondition " _
                        & " WHERE ReminderID=" & lReminderID _
                        & " ORDER BY tdReminderResultsPos.ReminderLevel DESC, tdReminderResultsPos.DueDate, tdOpenItemsDebtMain.OpenItemNr"
                    End If

                    Dim rsOI As Recordset
                    rsOI = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
                    ' The recordset is rewound before the EOF test, so the test checks for an
                    ' empty query result.
                    rsOI.MoveFirst()

                    rsNew = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdPrintFormsActions WHERE 0=1")

                    Dim k As Integer
                    If Not rsOI.EOF Then

                        With rsOI
                            For k = 0 To .Fields.Count() - 1
                                ' On top of the name filters, each column triggers a count query
                                ' on tsFilterFieldsPrivate. Any field listed there is left out.
                                If InStr(1, .Fields(k).Name, "hidden", False) = 0 And InStr(1, .Fields(k).Name, "Entity") = 0 _
                                        And DataMethods.glGetDBCount(oClientInfo, "tsFilterFieldsPrivate", "FieldName=" & DataTools.gsStr2Sql(.Fields(k).Name), "*", Sys.Data.PublicEnums.wfEnumDataSources.tsdef) = 0 Then
                                    rsNew.AddNew()
                                    rsNew("Actionid").Value = 150 + k
                                    ' Descriptions come from the dictionary's database field
                                    ' descriptions, not from a report header.
                                    rsNew("ActionDesc").Value = Dictionary.gsGetDBFieldDescription(oClientInfo, .Fields(k).Name)
                                    rsNew("ActionText").Value = "$" & .Fields(k).Name & ",0$"
                                    rsNew("Edition").Value = "*"
                                    lCurrGroupID = lCurrGroupID + 1
                                End If
                            Next k
                            ' Only the free user command is appended here. Reminders get no
                            ' caption, selection or footer entries.
                            rsNew.AddNew()
                            rsNew("Actionid").Value = 999
                            rsNew("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Benutzer-Befehl")
                            rsNew("ActionText").Value = "$DataCode,0$"
                            rsNew("ActionInfoText").Value = Dictionary.gsTranslate(oClientInfo, "Hinweis: Fügen Sie in einem solchen Feld beliebigen Text oder DataCodes ein.")


                        End With
                    Else
                        ' no records in datasource
                        rsNew.AddNew()
                        ' The loop was skipped, so k is 0 and the notice row gets ID 150.
                        rsNew("Actionid").Value = 150 + k
                        rsNew("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Sorry, there are no fields in current datasource.")
                        rsNew("ActionText").Value = ""
                    End If
                    rsNew.MoveFirst()
                    grsGetDataSourceFieldNames = rsNew
                    ' The query recordset is closed once its column names have been copied.
                    rsOI.Close()

            End Select
        Catch ex As Exception
            ' Any exception on any path is logged, and the result is reset to Nothing even if a
            ' list had already been assigned.
            oClientInfo.LogSysEvent("Error in grsGetDataSourceFieldNames:" & StringFunctions.vbCrLf & ex.Message)
            grsGetDataSourceFieldNames = Nothing
        End Try

    End Function

#End Region

End Class
