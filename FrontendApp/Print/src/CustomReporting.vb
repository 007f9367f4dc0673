' Maintains custom report definitions stored in tdCustomReports and prepares the placeholder lists
' used when designing their print forms. Saving reads field values from a posted XML form and
' either inserts a new row under a freshly generated ReportID or updates the existing one. Copying
' and deleting can optionally carry the linked print form design, and for data view reports the
' user data view, along with the report. The field-list routine resolves the report's data source,
' either a reporting business class created at run time or a user data view, and turns its fields
' into rows shaped like tdPrintFormsActions. SQL is assembled from templates whose #n# markers are
' replaced one by one, with text passed through gsSqlText and numbers through gsSqlNumber, while
' the remaining helpers read and write Name:value; parameter strings.
Imports dorrador.BusinessTasks.Reporting
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools
Imports dorrador.Sys.DataViews
Imports dorrador.Sys.Main
Imports dorrador.FrontendSystem.DataView


''' <summary>
''' Holds only Shared members and constants, so no state survives between calls. Every database
''' method takes the caller's ClientInfo for data access, user lookup and logging, and on failure
''' logs the method name with the message before rethrowing.
''' </summary>
Public Class CustomReporting

#Region "Constants"
    'Default values for columns in tdReportPages
    Private Const csDefRow As String = "1"
    Private Const csDefCol As String = "1"
    Private Const csDefContent As String = ""
    Private Const csDefActionID As Integer = 0
    Private Const csDefActionText As String = ""
    Private Const csDefAlign As String = "0;0"

    ''' <summary>
    ''' Parameter strings use the Name:value; layout read by gsGetTagValue and written by
    ''' gsSetTagValue, and an empty value is kept as Name:; so the name stays present. For example,
    ''' reading ColWidth from this string finds the name at 1, starts the value at 10, ends at the
    ''' semicolon at 13 and returns 100.
    ''' </summary>
    Private Const csDefParamsPrintMode As String = "ColWidth:100;RowHeight:0.5;FontHeight:;PosTypeToShow:;ShowDate:;DateON:;BGColor:;ColSpan:;RowSpan:;Nobreak:;Border:;"
    ''' <summary>
    ''' Both values are empty: reading ColWidth here gives a value start of 10 and a semicolon at
    ''' 10, so a zero-length value is returned.
    ''' </summary>
    Private Const csDefParamsElse As String = "ColWidth:;RowHeight:;"

    'Default values for display options
    Private Const csStdFormParams As String = "AutoPB:-1;DefaultFontHeight:9;PosDocHeight:;PBFactor:1;FontFamily:;Debug:0;DocID:;DocWidth:;DocPrint:0;"

#End Region

    ''' <summary>
    ''' Saves report data as custom report
    ''' </summary>
    Public Shared Function glReportSave(ByVal oClientInfo As ClientInfo, ByVal oXML As XmlDocument) As Integer
        ' Returns 0 when the XML has no root element or no form is chosen; otherwise returns the
        ' ReportID that was inserted or updated. Each node read with .text below must exist in the
        ' document, since reading .text of a missing node raises an error that is logged and
        ' rethrown.
        glReportSave = 0
        Dim oXMLNode As XmlNode
        Dim sWhere As String
        Dim sSQLST As String
        Dim sReportID As String

        Try

            oXMLNode = oXML.documentElement

            If oXMLNode Is Nothing Then GoTo Exit_Function

            ' The //-paths search the whole document, not only the root's children. An empty or
            ' absent ID becomes 0, so unless a report with ReportID 0 is stored, the save falls
            ' through to an insert.
            sReportID = gsSqlNumber(oXMLNode.selectSingleNode("//txtCurrReportID").text)
            If sReportID = "" Then sReportID = "0"

            sWhere = "ReportID=" & sReportID
            ' Without a form selection no database work happens and the function returns its
            ' initial 0.
            If oXMLNode.selectSingleNode("//cboForm").text = "" Then
                Exit Function
            End If

            ' A report counts as existing only if a row with this ReportID is found. When none is,
            ' the posted ID is discarded and a new one is drawn from RecordID, so a posted 0, or
            ' the ID of a deleted report, produces a fresh row, and that new ID is returned.
            If DataMethods.glGetDBCount(oClientInfo, "tdCustomReports", sWhere) = 0 Then
                sReportID = CStr(RecordID.glGetNextRecordID(oClientInfo, "tdCustomReports"))
                ' Text slots #2#, #4# and #8# sit inside quotes in the template and so receive
                ' gsSqlText output; numeric slots receive gsSqlNumber output or literal numbers.
                sSQLST = "INSERT tdCustomReports (ReportID,ReportDesc,DataSourceType,ReportingPage,UserDataViewID,FormID, CreateMenu , Owner) " & _
                        " VALUES (#1#,'#2#',#3#,'#4#',#5#,#6#,#7#,'#8#')"

                sSQLST = StringFunctions.Replace(sSQLST, "#1#", sReportID, True)
                sSQLST = StringFunctions.Replace(sSQLST, "#2#", gsSqlText(oXMLNode.selectSingleNode("//txtReportDesc").text), True)
                sSQLST = StringFunctions.Replace(sSQLST, "#3#", gsSqlNumber(oXMLNode.selectSingleNode("//txtDataSourceType").text), True)

                ' The raw txtDataSourceType text decides which source column is filled. A 1 stores
                ' the business-data name in ReportingPage and 0 as view ID; a 2 leaves
                ' ReportingPage empty and stores the chosen data view, or 0; any other value
                ' stores neither.
                Select Case (oXMLNode.selectSingleNode("//txtDataSourceType").text)
                    Case "1"
                        sSQLST = StringFunctions.Replace(sSQLST, "#4#", gsSqlText(oXMLNode.selectSingleNode("//cboBusinessData").text), True)
                        sSQLST = StringFunctions.Replace(sSQLST, "#5#", "0", True)
                    Case "2"
                        sSQLST = StringFunctions.Replace(sSQLST, "#4#", "", True)
                        sSQLST = StringFunctions.Replace(sSQLST, "#5#", IIf(oXMLNode.selectSingleNode("//cboDataView").text <> "", gsSqlNumber(oXMLNode.selectSingleNode("//cboDataView").text), "0"), True)
                    Case Else
                        sSQLST = StringFunctions.Replace(sSQLST, "#4#", "", True)
                        sSQLST = StringFunctions.Replace(sSQLST, "#5#", "0", True)
                End Select

                sSQLST = StringFunctions.Replace(sSQLST, "#6#", gsSqlNumber(oXMLNode.selectSingleNode("//cboForm").text), True)
                ' New reports always start with CreateMenu 0 and are owned by the current user.
                sSQLST = StringFunctions.Replace(sSQLST, "#7#", "0", True)

                sSQLST = StringFunctions.Replace(sSQLST, "#8#", gsSqlText(oClientInfo.oClientProperties.sCurrentUser), True)

                DataMethods2.glDBExecute(oClientInfo, sSQLST)

                glReportSave = CInt(sReportID)

            Else
                ' The update rewrites the source and form columns but leaves Owner and CreateMenu
                ' as stored. #2# carries its own trailing comma so that, when it is replaced by
                ' nothing, the SET list still starts cleanly at DataSourceType.
                sSQLST = "UPDATE tdCustomReports SET #2# " & _
                        " DataSourceType= #3# , " & _
                        " ReportingPage= '#4#', " & _
                        " UserDataViewID= #5# ," & _
                        " FormID= #6#" & _
                        " WHERE " & sWhere

                ' Only this node is checked for presence; without it the stored description is
                ' kept.
                If Not oXMLNode.selectSingleNode("//txtReportDesc") Is Nothing Then
                    sSQLST = StringFunctions.Replace(sSQLST, "#2#", "ReportDesc='" & gsSqlText(oXMLNode.selectSingleNode("//txtReportDesc").text) & "',", True)
                Else
                    sSQLST = StringFunctions.Replace(sSQLST, "#2#", "", True)
                End If
                sSQLST = StringFunctions.Replace(sSQLST, "#3#", gsSqlNumber(oXMLNode.selectSingleNode("//txtDataSourceType").text), True)

                Select Case (oXMLNode.selectSingleNode("//txtDataSourceType").text)
                    Case "1"
                        ' Unlike the insert, an empty business-data choice is stored here as the
                        ' text 0 rather than as an empty string.
                        sSQLST = StringFunctions.Replace(sSQLST, "#4#", gsSqlText(IIf(oXMLNode.selectSingleNode("//cboBusinessData").text <> "", oXMLNode.selectSingleNode("//cboBusinessData").text, "0")), True)
                        sSQLST = StringFunctions.Replace(sSQLST, "#5#", "0", True)
                    Case "2"
                        sSQLST = StringFunctions.Replace(sSQLST, "#4#", "", True)
                        sSQLST = StringFunctions.Replace(sSQLST, "#5#", IIf(oXMLNode.selectSingleNode("//cboDataView").text <> "", gsSqlNumber(oXMLNode.selectSingleNode("//cboDataView").text), "0"), True)
                    Case Else
                        sSQLST = StringFunctions.Replace(sSQLST, "#4#", "", True)
                        sSQLST = StringFunctions.Replace(sSQLST, "#5#", "0", True)
                End Select

                sSQLST = StringFunctions.Replace(sSQLST, "#6#", gsSqlNumber(oXMLNode.selectSingleNode("//cboForm").text), True)

                DataMethods2.glDBExecute(oClientInfo, sSQLST)

                ' The returned ID is the posted one after normalisation, for example " 12 "
                ' becomes 12.
                glReportSave = CInt(sReportID)

            End If

        Catch ex As Exception

            oClientInfo.LogSysEvent("Error in glReportSave:" & vbCrLf & ex.Message)
            Throw ex

        End Try
Exit_Function:


    End Function

    ''' <summary>
    ''' Deletes the tdCustomReports row and returns True. With bWithDesign the linked print form
    ''' goes too, but only when no other report uses the same FormID; if one does, nothing at all is
    ''' deleted and False is returned. Sections are removed only when their member is referenced by
    ''' no other form and its member type has DesignType 0, so shared members and members of other
    ''' design types survive.
    ''' </summary>
    Public Shared Function gbReportDelete(ByVal oClientInfo As ClientInfo, ByVal sReportID As String, Optional ByVal bWithDesign As Boolean = False) As Boolean

        Dim sWhere As String
        Dim lFormID As Integer
        Dim lMemberTypeID As Integer
        Dim lDesignType As Integer
        Dim sFormWhere As String
        Dim sSQLST As String
        Dim oRS As Recordset

        Try
            ' The ID is normalised first, so a non-numeric value throws before anything is
            ' deleted.
            sReportID = gsSqlNumber(sReportID)
            sWhere = "ReportID=" & sReportID

            If bWithDesign = True Then

                lFormID = DataMethods.glGetDBValue(oClientInfo, "FormID", "tdCustomReports", "ReportID=" & sReportID)
                ' This report itself is excluded, so only other reports using the form block the
                ' deletion.
                sFormWhere = "FormID=" & CStr(lFormID) & " AND ReportID<>" & sReportID

                If DataMethods.glGetDBCount(oClientInfo, "tdCustomReports", sFormWhere) > 0 Then
                    GoTo Exit_Function
                End If

                sSQLST = "SELECT * FROM tdPrintFormsSettings WHERE FORMID=" & CStr(lFormID)

                oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQLST)

                Do Until oRS.EOF
                    lMemberTypeID = DataMethods.glGetDBValue(oClientInfo, "MemberTypeID", "tdPrintFormMembers", "MemberID=" & gsCStr(oRS.Fields("MemberID").Value))
                    lDesignType = DataMethods.glGetDBValue(oClientInfo, "DesignType", "tdPrintFormsMemberTypes", "MemberTypeID=" & CStr(lMemberTypeID))

                    ' A count of 0 for other FormIDs means the member belongs to this form alone;
                    ' each member listed in the form's settings is checked separately.
                    If DataMethods.glGetDBCount(oClientInfo, "tdPrintFormsSettings", "FormID<>" & CStr(lFormID) & " AND MemberID=" & gsCStr(oRS.Fields("MemberID").Value)) = 0 Then
                        If lDesignType = 0 Then
                            ToolFunctions.gbDeleteSection(oClientInfo, gsCStr(oRS.Fields("MemberID").Value))
                        End If

                    End If

                    oRS.MoveNext()
                Loop
                oRS.Close()

                ' The FormID is read again through the report's own row, which still exists here;
                ' the report row itself is deleted only after this call.
                ToolFunctions.gbDeleteForm(oClientInfo, CStr(DataMethods.glGetDBValue(oClientInfo, "FormID", "tdCustomReports", sWhere)))

            End If

            DataMethods2.glDBDelete(oClientInfo, "tdCustomReports", sWhere)


            gbReportDelete = True

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in gbReportDelete:" & vbCrLf & ex.Message)
            Throw ex

        End Try

Exit_Function:

    End Function

    ''' <summary>
    ''' Creates a new tdCustomReports row from an existing one and returns its new ReportID, or 0 if
    ''' the source is not found. An empty sReportDesc becomes the translated prefix followed by the
    ''' source description. With bWithDesign the print form is duplicated when it exists in
    ''' tdPrintForms, a data view report (type 2) also gets its own copy of the user data view, and
    ''' the new row points at these copies.
    ''' </summary>
    Public Shared Function glReportCopy(ByVal oClientInfo As ClientInfo, ByVal sReportID As String, ByVal sReportDesc As String, Optional ByVal bWithDesign As Boolean = False) As Integer
        Dim sWhere As String
        Dim sSQLST As String
        Dim oRS As Recordset

        Dim lNewFormID As Integer
        Dim sNewReportID As String
        Dim lNewDVID As Integer

        Try

            sReportID = gsSqlNumber(sReportID)
            sWhere = "ReportID=" & sReportID
            oRS = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCustomReports", sWhere)

            If oRS.EOF Then
                glReportCopy = 0
                oRS.Close()
                GoTo Exit_Module
            End If

            sNewReportID = CStr(RecordID.glGetNextRecordID(oClientInfo, "tdCustomReports"))

            If sReportDesc = "" Then
                sReportDesc = Dictionary.gsTranslate(oClientInfo, "Kopie von_") & CStr(CStr(oRS.Fields("ReportDesc").sValue))
            End If

            ' lNewFormID stays 0 when FormID is null or the form is not found in tdPrintForms, and
            ' while bWithDesign is set that 0 is what the copy stores as FormID.
            If bWithDesign = True And IsDBNull(oRS.Fields("FormID").Value) = False Then
                If DataMethods.glGetDBCount(oClientInfo, "tdPrintForms", "FormID=" & gsCStr(oRS.Fields("FormID").Value)) > 0 Then
                    lNewFormID = ToolFunctions.gnCopyForm(oClientInfo, gsCStr(oRS.Fields("FormID").Value), sReportDesc, True)
                End If

            End If

            ' Data source type 2 means a user data view; the copy is named after the new report
            ' description, and its ID goes into UserDataViewID further down.
            If bWithDesign = True And oRS.Fields("DataSourceType").lValue = 2 Then
                'Eine neue Kopie der Datenansicht anlegen
                lNewDVID = dorrador.FrontendSystem.DataView.DataViewTools.glCopyUserDataView(oClientInfo, CInt(oRS.Fields("UserDataViewID").lValue), sReportDesc)
            End If

            ' Unlike glReportSave, the copy also carries DataViewName and CreateMenu over from the
            ' source row, while Owner is set to the current user rather than copied.
            sSQLST = "INSERT tdCustomReports (ReportID,ReportDesc,DataSourceType,ReportingPage,DataViewName,UserDataViewID,FormID,CreateMenu, Owner) " & _
                    " VALUES (#1#,'#2#',#3#,'#4#','#5#',#6#,#7#,#8#,'#9#')"

            sSQLST = StringFunctions.Replace(sSQLST, "#1#", sNewReportID, True)
            sSQLST = StringFunctions.Replace(sSQLST, "#2#", gsSqlText(sReportDesc), True)
            sSQLST = StringFunctions.Replace(sSQLST, "#3#", gsCStr(oRS.Fields("DataSourceType").Value), True)
            ' Null source texts become empty strings before escaping, since they are placed inside
            ' quotes.
            sSQLST = StringFunctions.Replace(sSQLST, "#4#", gsSqlText(IIf(IsDBNull(oRS.Fields("ReportingPage").Value) = True, "", oRS.Fields("ReportingPage").sValue)), True)

            sSQLST = StringFunctions.Replace(sSQLST, "#5#", gsSqlText(IIf(IsDBNull(oRS.Fields("DataViewName").Value) = True, "", oRS.Fields("DataViewName").sValue)), True)

            If bWithDesign = True And oRS.Fields("DataSourceType").lValue = 2 Then
                sSQLST = StringFunctions.Replace(sSQLST, "#6#", CStr(lNewDVID), True)
            Else
                sSQLST = StringFunctions.Replace(sSQLST, "#6#", CStr(oRS.Fields("UserDataViewID").lValue), True)
            End If

            ' IIf evaluates both branches, so the source FormID is read even when the new form ID
            ' is the one used.
            sSQLST = StringFunctions.Replace(sSQLST, "#7#", IIf(bWithDesign = True, CStr(lNewFormID), gsCStr(oRS.Fields("FormID").Value)), True)

            sSQLST = StringFunctions.Replace(sSQLST, "#8#", CStr(oRS.Fields("CreateMenu").lValue), True)

            sSQLST = StringFunctions.Replace(sSQLST, "#9#", gsSqlText(oClientInfo.oClientProperties.sCurrentUser), True)

            DataMethods2.glDBExecute(oClientInfo, sSQLST)

            oRS.Close()
            glReportCopy = CInt(sNewReportID)


        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in glReportCopy:" & vbCrLf & ex.Message)
            Throw ex

        End Try

Exit_Module:


    End Function

    ''' <summary>
    ''' Returns a recordset with the columns of tdPrintFormsActions, filled in memory with one row
    ''' per placeholder the report designer can insert. ActionText holds the placeholder, such as
    ''' $Name,0$, and Edition is * for field and footer rows. For DataSourceType 0, 3 or any
    ''' unhandled value no recordset is assigned and Nothing is returned. lCurrGroupID limits data
    ''' view fields to one table of the view, and sParams overrides the stored client value
    ''' ReportParams for business-class sources.
    ''' </summary>
    Public Shared Function grsGetDataSourceFieldNames(ByVal oClientInfo As ClientInfo, ByVal sReportID As String, Optional ByVal lCurrGroupID As Integer = 0, Optional ByVal sParams As String = "") As Recordset
        Dim lDataSourceType As Integer
        Dim sDataSource As String = ""
        Dim lDataViewID As Integer
        Dim oReport As dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
        Dim sAssy As String = ""
        Dim oRS As Recordset
        Dim colReportFields As dorrador.Sys.Tools.Collection
        Dim oDataView As New dorrador.Sys.DataViews.DataView
        Dim oDataViewField As New DataViewField
        Dim oDVMetods As New DataViewMethods
        Dim oDVTools As New dorrador.Sys.DataViews.DataViewTools
        Dim sReportIDent As String = ""
        Dim lCountAddFields As Integer
        Dim i As Integer
        Dim oDynamicObject As DynamicObject
        Dim oRptGroupFooter As dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter
        Dim oRptFooterItem As dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooterItem
        Dim oRS2 As Recordset
        Dim sGroupKey As String = ""
        Dim oRptHeader As dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader
        Dim oRptFooter As dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter
        Dim sDataViewName As String = ""
        Dim sParamsCurr As String = ""

        Try

            sReportID = gsSqlNumber(sReportID)
            lDataSourceType = CInt(DataMethods.glGetDBValue(oClientInfo, "DataSourceType", "tdCustomReports", "ReportID=" & sReportID))

            Select Case lDataSourceType
                Case 0
                    'Do nothing

                Case 1
                    sDataSource = DataMethods.gsGetDBValue(oClientInfo, "ReportingPage", "tdCustomReports", "ReportID=" & sReportID)

                    ' These three lookups read tsReportingPage from the system data source, keyed
                    ' by the report's stored ReportingPage name.
                    sAssy = DataMethods.gsGetDBValue(oClientInfo, "BusinessComponent", "tsReportingPage", "ReportingName='" & gsSqlText(sDataSource) & "'", "", PublicEnums.wfEnumDataSources.wfDataSourceSystem)
                    sReportIDent = DataMethods.gsGetDBValue(oClientInfo, "BusinessTaskFullName", "tsReportingPage", "ReportingName='" & gsSqlText(sDataSource) & "'", "", PublicEnums.wfEnumDataSources.wfDataSourceSystem)
                    Dim sBusinessTask As String = DataMethods.gsGetDBValue(oClientInfo, "BusinessTask", "tsReportingPage", "ReportingName='" & gsSqlText(sDataSource) & "'", "", PublicEnums.wfEnumDataSources.wfDataSourceSystem)

                    ' Without a BusinessComponent the standard report class is used. Otherwise,
                    ' when no BusinessTaskFullName is set, the class name is built under
                    ' dorrador.BusinessTasks.Reporting, and a leading "wfRpt" (any case) is
                    ' dropped from the assembly name.
                    If sAssy = "" Then
                        sAssy = "wfRptStandard"
                        sReportIDent = "dorrador.BusinessTasks.Reporting.Standard.StdReport"
                    Else
                        If sReportIDent <> "" Then
                            'OK, do nothing here
                        Else
                            ' For example, BusinessComponent wfRptSales with BusinessTask Monthly
                            ' gives dorrador.BusinessTasks.Reporting.Sales.Monthly, and a
                            ' component named Sales gives the same class name.
                            If LCase(Left(sAssy, 5)) = "wfrpt" Then
                                sReportIDent = "dorrador.BusinessTasks.Reporting." & Mid(sAssy, 6) & "." & sBusinessTask
                            Else
                                sReportIDent = "dorrador.BusinessTasks.Reporting." & sAssy & "." & sBusinessTask

                            End If
                        End If
                    End If

                    ' The created object must implement IRptInterface; otherwise the cast throws,
                    ' and the error is logged and rethrown.
                    oReport = CType(BasicFunctions.CreateObject(sAssy, sReportIDent), dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface)

                    If sParams = "" Then
                        sParamsCurr = ClientValues.gsGetClientValue(oClientInfo, "ReportParams")
                    Else
                        sParamsCurr = sParams
                    End If

                    ' Only the field list and EOF state of the returned body are used; none of its
                    ' row values are read.
                    oRS = oReport.grsGetRptBody(oClientInfo, sParamsCurr, -1)

                    ' WHERE 0=1 returns no rows but yields an empty recordset with the table's
                    ' columns, which is then filled with AddNew.
                    oRS2 = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdPrintFormsActions WHERE 0=1")

                    oRS.MoveFirst()

                    If Not oRS.EOF Then

                        For i = 0 To oRS.Fields.Count - 1
                            ' Fields whose names contain hidden or Entity are skipped, but
                            ' ActionID still uses the raw field index, so IDs can have gaps: with
                            ' field 0 hidden and field 1 shown, the first row gets 151.
                            If (InStr(1, CType(oRS.Fields()(i), Field).Name, "hidden", False) = 0) And (InStr(1, CType(oRS.Fields()(i), Field).Name, "Entity") = 0) Then
                                lCountAddFields = lCountAddFields + 1
                                oRS2.AddNew()
                                oRS2.Fields("Actionid").Value = 150 + i
                                ' An unnamed field is addressed by its index, so field 3 becomes
                                ' $3,0$.
                                If CType(oRS.Fields()(i), Field).Name = "" Then
                                    oRS2.Fields("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Feld") & "(" & gsCStr(i) & ")"
                                    oRS2.Fields("ActionText").Value = "$" & gsCStr(i) & ",0$"
                                Else
                                    ' Group-title fields are taken back out of lCountAddFields, so
                                    ' the counter tracks only plain data fields; header items
                                    ' below are picked by that same numbering.
                                    If InStr(1, CType(oRS.Fields()(i), Field).Name, "rptGroup", False) > 0 Then
                                        lCountAddFields = lCountAddFields - 1
                                        oRS2.Fields("ActionDesc").Value = StringFunctions.Replace(gsCStr(CType(oRS.Fields()(i), Field).Name), "rptGroup", "Gruppentitel-", False)
                                        oRS2.Fields("ActionText").Value = "$" & gsCStr(CType(oRS.Fields()(i), Field).Name) & ",0$"
                                        oRS2.Fields("ActionInfoText").Value = Dictionary.gsTranslate(oClientInfo, "Hinweis: Fügen Sie diesen Befehl in eine gesonderte Zeile unterhalb der Überschrift-Zeile ein.")
                                    Else
                                        ' The header is requested again for each plain field, and
                                        ' its item at position lCountAddFields supplies the
                                        ' description, so header items must be listed in the order
                                        ' of the visible non-group fields.
                                        oRptHeader = oReport.goGetRptHeader(oClientInfo, sParamsCurr)
                                        If oRptHeader Is Nothing Then
                                            oRS2.Fields("ActionDesc").Value = CType(oRS.Fields()(i), Field).Name
                                        Else
                                            oRS2.Fields("ActionDesc").Value = gsCStr(CType(oRptHeader.gcolGetItems()(lCountAddFields), dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeaderItem).sDesc)
                                        End If

                                        oRS2.Fields("ActionText").Value = "$" & CType(oRS.Fields()(i), Field).Name & ",0$"
                                    End If
                                End If
                                oRS2.Fields("Edition").Value = "*"
                            End If
                        Next
                        ' One fixed row with ActionID 999 follows the field rows whenever the body
                        ' had rows, letting the user type free text or DataCodes.
                        oRS2.AddNew()
                        oRS2.Fields("Actionid").Value = 999
                        oRS2.Fields("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Benutzer-Befehl")
                        oRS2.Fields("ActionText").Value = "$DataCode,0$"
                        oRS2.Fields("ActionInfoText").Value = Dictionary.gsTranslate(oClientInfo, "Hinweis: Fügen Sie in einem solchen Feld beliebigen Text oder DataCodes ein.")

                        ' sGroupKey is still empty here. Footer items are numbered from 1 in
                        ' collection order: the first group footer item gets ActionID 171 and
                        ' $RPTGROUPFOOTER,1$, and the first report footer item gets 191 and
                        ' $RPTFOOTER,1$.
                        oRptGroupFooter = oReport.goGetRptGroupFooter(oClientInfo, sParamsCurr, sGroupKey)

                        i = 1
                        If Not oRptGroupFooter Is Nothing Then
                            If oRptGroupFooter.gcolGetItems.Count > 0 Then
                                For Each oRptFooterItem In oRptGroupFooter.gcolGetItems
                                    oRS2.AddNew()
                                    oRS2.Fields("Actionid").Value = 170 + i
                                    ' Named footer items show name and description joined by a
                                    ' comma; unnamed ones get a translated label with their
                                    ' position.
                                    If oRptFooterItem.sName = "" Then
                                        oRS2.Fields("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Gruppenfuß-Feld") & "(" & gsCStr(i) & ")"
                                    Else
                                        oRS2.Fields("ActionDesc").Value = oRptFooterItem.sName & "," & oRptFooterItem.sDesc
                                    End If

                                    oRS2.Fields("ActionText").Value = "$RPTGROUPFOOTER," & gsCStr(i) & "$"

                                    oRS2.Fields("Edition").Value = "*"
                                    i = i + 1
                                Next

                            End If
                        End If
                        oRptGroupFooter = Nothing

                        oRptFooter = oReport.goGetRptFooter(oClientInfo, sParamsCurr, sGroupKey)

                        i = 1
                        If Not oRptFooter Is Nothing Then
                            If oRptFooter.gcolGetItems.Count > 0 Then
                                For Each oRptFooterItem In oRptFooter.gcolGetItems
                                    oRS2.AddNew()
                                    oRS2.Fields("Actionid").Value = 190 + i
                                    If oRptFooterItem.sName = "" Then
                                        oRS2.Fields("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Berichtsfuß-Feld") & "(" & gsCStr(i) & ")"
                                    Else
                                        oRS2.Fields("ActionDesc").Value = oRptFooterItem.sName & "," & oRptFooterItem.sDesc
                                    End If

                                    oRS2.Fields("ActionText").Value = "$RPTFOOTER," & gsCStr(i) & "$"

                                    oRS2.Fields("Edition").Value = "*"
                                    i = i + 1
                                Next

                            End If
                        End If
                        oRptFooter = Nothing


                    Else
                        ' i has not been assigned on this path, so the single message row gets
                        ' ActionID 150.
                        oRS2.AddNew()
                        oRS2.Fields("Actionid").Value = 150 + i
                        oRS2.Fields("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Sorry, there are no fields in current datasource.")
                        oRS2.Fields("ActionText").Value = ""

                    End If

                    oRS2.MoveFirst()

                    grsGetDataSourceFieldNames = oRS2
                    oRS.Close()
                    oReport = Nothing
                Case 2
                    lDataViewID = DataMethods.glGetDBValue(oClientInfo, "UserDataViewID", "tdCustomReports", "ReportID=" & sReportID)

                    oDataView.bInit(oClientInfo, lDataViewID)

                    colReportFields = dorrador.Sys.DataViews.DataViewTools.gcolGetUserDataViewFieldsAll(oClientInfo, lDataViewID)

                    oRS2 = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdPrintFormsActions WHERE 0=1")

                    ' Group IDs are 1-based: lCurrGroupID 1 selects DataViewTables(0), while 0
                    ' keeps sDataViewName empty and lists the fields of all tables.
                    If lCurrGroupID <> 0 Then
                        sDataViewName = CType(oDataView.DataViewTables(lCurrGroupID - 1), DataViewTable).sDataViewName
                    End If

                    i = 1
                    If Not colReportFields Is Nothing Then
                        If colReportFields.Count > 0 Then
                            For Each oDynamicObject In colReportFields
                                ' With a group set, only fields whose DVName equals that table's
                                ' name are listed, numbered from ActionID 151 upward. The
                                ' placeholder joins view and field name, so DVName Orders and
                                ' FieldName Total give $Orders_Total,0$.
                                If oDynamicObject.sProp("DVName", "") = sDataViewName Or lCurrGroupID = 0 Then
                                    oRS2.AddNew()
                                    oRS2.Fields("Actionid").Value = 150 + i
                                    oRS2.Fields("ActionDesc").Value = oDynamicObject.sProp("FieldDesc", "")
                                    oRS2.Fields("ActionText").Value = "$" & oDynamicObject.sProp("DVName", "") & "_" & oDynamicObject.sProp("FieldName", "") & "," & gsCStr(0) & "$"
                                    oRS2.Fields("ActionInfoText").Value = oDynamicObject.sProp("DVDesc", "")
                                    oRS2.Fields("Edition").Value = "*"
                                    i = i + 1
                                End If
                            Next
                        End If
                    Else
                        ' A message row appears only when no collection is returned; an empty
                        ' collection yields an empty recordset.
                        oRS2.AddNew()
                        oRS2.Fields("Actionid").Value = 150 + i
                        oRS2.Fields("ActionDesc").Value = Dictionary.gsTranslate(oClientInfo, "Sorry, there are no fields in current dataview.")
                        oRS2.Fields("ActionText").Value = ""

                    End If


                    oRS2.MoveFirst()

                    grsGetDataSourceFieldNames = oRS2
                Case 3

            End Select

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in grsGetDataSourceFieldNames:" & vbCrLf & ex.Message)
            Throw ex

        End Try


    End Function

    ''' <summary>
    ''' Reads one value from a Name:value; string by locating the name with a substring search,
    ''' skipping the name and its colon, and taking the text up to the next semicolon after the
    ''' name. Empty input, or a name that is not found, gives an empty string. The first place the
    ''' name appears is used, even when that is inside a longer name.
    ''' </summary>
    Public Shared Function gsGetTagValue(ByVal sTagString As String, ByVal sValueName As String) As String
        Dim lStartPos As Integer
        Dim lEndPos As Integer
        Dim lStartValue As Integer

        If sTagString = "" Then
            Return ""
        End If

        lStartPos = StringFunctions.InStr(1, sTagString, sValueName)

        If lStartPos = 0 Then
            Return ""
        End If

        lStartValue = lStartPos + StringFunctions.Len(sValueName) + 1
        lEndPos = StringFunctions.InStr(lStartPos, sTagString, ";")

        ' Without a later semicolon lEndPos is 0, and Abs turns the negative length into
        ' lStartValue. For A:xy that means Mid from 3 for 3 characters, giving xy.
        Return StringFunctions.Mid(sTagString, lStartValue, Math.Abs(lEndPos - lStartValue))

    End Function

    ''' <summary>
    ''' Returns sTagString with the value of sValueName replaced, or with Name:value; appended when
    ''' the name is not present; sValue is passed ByRef but not changed. For example, setting
    ''' ColWidth to 80 in ColWidth:100;RowHeight:0.5; keeps the first 9 characters, inserts 80 and
    ''' resumes at the semicolon at 13, giving ColWidth:80;RowHeight:0.5;.
    ''' </summary>
    Public Shared Function gsSetTagValue(ByVal sTagString As String, ByVal sValueName As String, ByRef sValue As String) As String
        Dim lStartPos As Integer
        Dim lEndPos As Integer
        Dim lStartValue As Integer

        lStartPos = StringFunctions.InStr(1, sTagString, sValueName)

        If lStartPos <> 0 Then

            lStartValue = lStartPos + StringFunctions.Len(sValueName) + 1
            lEndPos = StringFunctions.InStr(lStartPos, sTagString, ";")
            sTagString = StringFunctions.Left(sTagString, lStartValue - 1) & sValue & StringFunctions.Mid(sTagString, lEndPos)

        Else
            ' The new pair is joined directly onto the existing text, so that text needs a
            ' trailing semicolon for the pairs to stay separate.
            sTagString = sTagString & sValueName & ":" & sValue & ";"

        End If

        Return sTagString

    End Function

    ''' <summary>
    ''' Escapes text for a single-quoted SQL literal by doubling each quote, so it's becomes it''s;
    ''' Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function gsSqlText(ByVal sValue As String) As String
        If sValue Is Nothing Then Return ""
        Return sValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Normalises a number for SQL: surrounding spaces are trimmed and the value is reparsed as
    ''' Long, so " 007 " becomes 7. Nothing or blank gives an empty string, which glReportSave turns
    ''' into 0; any other non-integer text, including decimals, throws ArgumentException.
    ''' </summary>
    Private Shared Function gsSqlNumber(ByVal sValue As String) As String
        Dim lValue As Long
        If sValue Is Nothing OrElse sValue.Trim() = "" Then Return ""
        If Not Long.TryParse(sValue.Trim(), lValue) Then
            Throw New ArgumentException("Invalid numeric value: " & sValue)
        End If
        Return CStr(lValue)
    End Function


End Class
