Option Explicit On

Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.UI
Imports dorrador.Sys.Main
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Xml

Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.File
Imports dorrador.Sys.Tools.ErrorHandling


Partial Public Class ToolFunctions

    '''<summary>
    ''' Konfigurationsdaten abspeichern
    ''' </summary>
    Public Shared Function gbConfigSave(ByVal oClientInfo As ClientInfo, ByVal oXML As XmlDocument) As Boolean
        ' Reads the print dialog's parameters from the request XML and writes one UPDATE per print
        ' job of the given entity. Each dialog control name ends in the JobID it belongs to, e.g.
        ' cboForm_7 for job 7, so the loop pairs rows of tdPrintVariantsConfig with their controls
        ' by that suffix.
        Dim nxPrint As XmlNode
        Dim sSql As String
        Dim rsData As Recordset
        Dim sPrintType As String = ""
        Try
            ' Every later lookup is relative to this DlgParams node. If the path is missing,
            ' nxPrint is Nothing and the next line throws, which ends in the Catch below.
            nxPrint = oXML.selectSingleNode("//Call/Params/DlgParams")

            sSql = "SELECT * FROM tdPrintVariantsConfig WHERE EntityName=" & _
                gsStr2Sql(nxPrint.selectSingleNode("txtEntityName").text)
            rsData = grsGetDBRecordsetDirect(oClientInfo, sSql)

            ' Only rows whose EntityName matches txtEntityName are visited, one job per row.
            Do While Not rsData.EOF
                ' A job without a cboForm control in the dialog is skipped and keeps its stored
                ' settings.
                If Not nxPrint.selectSingleNode(("cboForm_" & rsData.Fields("JobID").sValue)) Is Nothing Then
                    Dim sTable As String
                    Dim sUpdate As String
                    Dim sFormID As String
                    Dim sBatchID As String
                    Dim sPreview As String
                    Dim sCustomerFrom As String
                    Dim sCustomerTo As String
                    Dim sCustomerGroup As String
                    Dim sDivisionID As String
                    Dim sEmailTo As String
                    Dim sEmailSubject As String
                    Dim sUserInitials As String
                    Dim sPrintInfoText As String
                    Dim sIsNegativ As String
                    sTable = "tdPrintVariantsConfig"
                    ' The mode is found by substring in the radioMode value, and Direct is split
                    ' into Server or Direct by the chkServer checkbox. If no substring matches,
                    ' sPrintType keeps the value set for the previous job, because it is declared
                    ' outside the loop.
                    If InStr(1, nxPrint.selectSingleNode("radioMode_" & rsData.Fields("JobID").sValue).text, "Direct", False) <> 0 Then
                        If gbCBool(nxPrint.selectSingleNode("chkServer_" & rsData.Fields("JobID").sValue).text) Then
                            sPrintType = "Server"
                        Else
                            sPrintType = "Direct"
                        End If
                    ElseIf InStr(1, nxPrint.selectSingleNode("radioMode_" & rsData.Fields("JobID").sValue).text, "Batch", False) <> 0 Then
                        sPrintType = "Batch"

                    ElseIf InStr(1, nxPrint.selectSingleNode("radioMode_" & rsData.Fields("JobID").sValue).text, "Email", False) <> 0 Then
                        sPrintType = "Email"

                    ElseIf InStr(1, nxPrint.selectSingleNode("radioMode_" & rsData.Fields("JobID").sValue).text, "Report", False) <> 0 Then
                        sPrintType = "Report"
                    End If
                    ' Report mode stores the selected report id in FormID instead of the form
                    ' combo's value. glCInt turns the combo text into a number before it is
                    ' concatenated.
                    If sPrintType = "Report" Then
                        sFormID = gsCStr(glCInt(nxPrint.selectSingleNode("cboReport_" & rsData.Fields("JobID").sValue).text))
                    Else
                        sFormID = gsCStr(glCInt(nxPrint.selectSingleNode("cboForm_" & rsData.Fields("JobID").sValue).text))
                    End If

                    ' An empty batch combo is stored as 0, and the division combo below follows
                    ' the same rule.
                    If nxPrint.selectSingleNode("cboBatches_" & rsData.Fields("JobID").sValue).text <> "" Then
                        sBatchID = gsCStr(glCInt(nxPrint.selectSingleNode("cboBatches_" & rsData.Fields("JobID").sValue).text))
                    Else
                        sBatchID = "0"
                    End If
                    sPreview = gsCStr(glCInt(nxPrint.selectSingleNode("chkPreview_" & rsData.Fields("JobID").sValue).text))
                    ' Free-text fields go through gsStr2Sql and are concatenated as quoted
                    ' literals, while numeric fields are concatenated bare.
                    sCustomerFrom = gsStr2Sql(nxPrint.selectSingleNode("txtCustomerIDFrom_" & rsData.Fields("JobID").sValue).text)
                    sCustomerTo = gsStr2Sql(nxPrint.selectSingleNode("txtCustomerIDTo_" & rsData.Fields("JobID").sValue).text)
                    sCustomerGroup = gsStr2Sql(nxPrint.selectSingleNode("cboCustomerGroups_" & rsData.Fields("JobID").sValue).text)
                    If nxPrint.selectSingleNode("cboDivisions_" & rsData.Fields("JobID").sValue).text <> "" Then
                        sDivisionID = gsCStr(glCInt(nxPrint.selectSingleNode("cboDivisions_" & rsData.Fields("JobID").sValue).text))
                    Else
                        sDivisionID = "0"
                    End If
                    sEmailTo = gsStr2Sql(nxPrint.selectSingleNode("txtEmailTo_" & rsData.Fields("JobID").sValue).text)
                    sEmailSubject = gsStr2Sql(nxPrint.selectSingleNode("txtEmailSubject_" & rsData.Fields("JobID").sValue).text)
                    ' Only these two controls may be absent. A missing node makes .text throw on
                    ' Nothing, and the fallback stores an empty SQL string literal. Any other
                    ' missing control aborts the whole save.
                    Try
                        sUserInitials = gsStr2Sql(nxPrint.selectSingleNode("cboUserInitials_" & rsData.Fields("JobID").sValue).text)
                    Catch
                        sUserInitials = "''"
                    End Try
                    Try
                        ' Left caps the info text at 200 characters before it is quoted.
                        sPrintInfoText = gsStr2Sql(Left(nxPrint.selectSingleNode("txtPrintInfoText_" & rsData.Fields("JobID").sValue).text, 200))
                    Catch
                        sPrintInfoText = "''"
                    End Try
                    ' Checkbox values are stored as the integer glCInt makes of their text, like
                    ' the preview flag above.
                    sIsNegativ = gsCStr(glCInt(nxPrint.selectSingleNode("chkIsNegativ_" & rsData.Fields("JobID").sValue).text))
                    ' Each UPDATE is keyed by JobID only. EntityName serves just to pick the rows
                    ' in the SELECT above.
                    sUpdate = "UPDATE " & sTable & " " & _
                            "SET PrintType  = '" & sPrintType & "', " & _
                            "FormID     = " & sFormID & ",   " & _
                            "BatchID    = " & sBatchID & ",   " & _
                            "Preview    = " & sPreview & ",    " & _
                            "CustomerFrom = " & sCustomerFrom & ",   " & _
                            "CustomerTo   = " & sCustomerTo & ",   " & _
                            "CustomerGroup = " & sCustomerGroup & ",  " & _
                            "DivisionID = " & sDivisionID & ",   " & _
                            "EmailTo = " & sEmailTo & ",   " & _
                            "EmailSubject = " & sEmailSubject & "   , " & _
                            "UserInitials = " & sUserInitials & "   , " & _
                            "PrintInfoText = " & sPrintInfoText & "   , " & _
                            "IsNegativ = " & sIsNegativ & "   " & _
                            "WHERE JobID=" & rsData.Fields("JobID").sValue
                    ' Debug.Print writes the statement only in debug builds.
                    Debug.Print(sUpdate)
                    glDBExecute(oClientInfo, sUpdate)
                End If
                rsData.MoveNext()
            Loop
            rsData.Close()

            Return True

        Catch ex As Exception
            ' Updates already executed for earlier jobs remain when a later job fails. The error
            ' is logged and then rethrown.
            oClientInfo.LogSysEvent("Error in gbConfigSave:" & _
                                    vbCrLf() & ex.Message)
            Throw (ex)
        End Try

    End Function

    ''' <summary>
    ''' Inserts a section into a form's ordered section list directly after position sSequence.
    ''' Example: with sequences 1, 2, 3 and sSequence "2", row 3 moves to 4 and the new row gets 3.
    ''' </summary>
    Public Shared Function gbInsertSectionAfter(ByVal oClientInfo As ClientInfo, _
                                                ByVal sFormID As String, _
                                                ByVal sMemberID As String, _
                                                ByVal sSequence As String) As Boolean
        Dim lSequence As Integer
        Dim sSqlUpdateToAddSpaceForInsert As String
        Dim sSqlInsert As String
        Dim lSectionID As Integer
        Try
            lSequence = glCInt(sSequence)
            ' Shifting first frees the slot lSequence+1. Rows at or below lSequence keep their
            ' positions.
            sSqlUpdateToAddSpaceForInsert = "Update tdPrintFormsSettings  SET " & _
                    "Sequence=Sequence +1  " & _
                    "WHERE FormID=" & gsCStr(glCInt(sFormID)) & " AND Sequence > " & gsCStr(lSequence)
            glDBExecute(oClientInfo, sSqlUpdateToAddSpaceForInsert)

            ' A member id of 0 is replaced by the smallest MemberID in tdPrintFormMembers, read
            ' from the current database with 0 as the default.
            If sMemberID = 0 Then
                lSectionID = 0
                lSectionID = glGetDBValue(oClientInfo, "MIN(MemberID)", "tdPrintFormMembers", "", 0, wfEnumDataSources.wfDBCurrent)
                sMemberID = gsCStr(lSectionID)
            Else

            End If

            sSqlInsert = "INSERT tdPrintFormsSettings (FormID,MemberID,Sequence) " & _
                        " VALUES(" & gsCStr(glCInt(sFormID)) & "," & gsCStr(sMemberID) & "," & _
                                    gsCStr(lSequence + 1) & ")"
            ' True only when the INSERT reports at least one affected row.
            Return glDBExecute(oClientInfo, sSqlInsert) > 0
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in gbInsertSectionAfter:" & _
                        vbCrLf() & ex.Message)
            Throw (ex)
        End Try

    End Function

    ''' <summary>
    ''' Removes one section reference identified by form, member and position. The remaining
    ''' sequences are not renumbered, so deleting 2 from 1, 2, 3 leaves 1, 3.
    ''' </summary>
    Public Shared Function gbDelSectionRef(ByVal oClientInfo As ClientInfo, ByVal sFormID As String, ByVal sMemberID As String, ByVal sSequence As String) As Boolean
        Dim sSql As String
        Try
            sSql = "DELETE tdPrintFormsSettings  " & _
                       "WHERE Sequence = " & _
                        gsCStr(glCInt(sSequence)) & _
                        " AND MemberID=" & _
                        gsCStr(glCInt(sMemberID)) & _
                        " AND FormID=" & gsCStr(glCInt(sFormID))
            ' True when at least one row was deleted. All three ids pass through glCInt before
            ' they are concatenated.
            Return glDBExecute(oClientInfo, sSql) > 0
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in gbDelSectionRef:" & _
                                    vbCrLf() & ex.Message)
            Throw (ex)
        End Try
    End Function


    ''' <summary>
    ''' Turns five XML entities back into characters. &amp;amp; is replaced first, and &amp;apos;
    ''' becomes a backslash followed by an apostrophe. The argument is passed ByRef but is not
    ''' changed.
    ''' </summary>
    Private Shared Function msXMLDecode(ByRef sValue As String) As String
        If sValue = "" Then Return ""
        Dim sText As String
        sText = sValue
        If sText <> "" Then
            sText = Replace(sText, "&amp;", "&", False)
            sText = Replace(sText, "&lt;", "<", False)
            sText = Replace(sText, "&gt;", ">", False)
            sText = Replace(sText, "&apos;", "\'", False)
            sText = Replace(sText, "&quot;", """", False)
        End If
        Return sText
    End Function

    ''' <summary>
    ''' Sets one named tag inside the Params text of a member's content cells. An lRow or lCol of -1
    ''' leaves that coordinate out of the filter, so -1 and -1 update every cell of the member.
    ''' Example: member 5, lRow 2 and lCol -1 give "MemberID=5 AND Row=2".
    ''' </summary>
    Public Shared Function gbSetParams(ByVal oClientInfo As ClientInfo, _
                                        ByVal lMemberID As Integer, _
                                        ByVal sName As String, _
                                        ByVal sValue As String, _
                                       Optional ByVal lRow As Integer = -1, _
                                       Optional ByVal lCol As Integer = -1) As Boolean
        Try

            Dim sWhere As String
            Dim rsData As Recordset
            Dim sSql As String
            Dim sParams As String

            sWhere = "MemberID=" & lMemberID & _
                            IIf(lRow <> -1, " AND Row=" & lRow, "") & _
                            IIf(lCol <> -1, " AND Col=" & lCol, "")

            sSql = "SELECT * FROM tdPrintFormsMemberContent WHERE " & sWhere
            rsData = grsGetDBRecordsetDirect(oClientInfo, sSql)
            Do While Not rsData.EOF
                ' gsSetTagValue rewrites tag sName in the stored parameter string. Each row is
                ' then written back separately, keyed by its own Row and Col.
                sParams = rsData.Item("Params").sValue

                sParams = gsSetTagValue(sParams, sName, sValue)

                sSql = "UPDATE tdPrintFormsMemberContent " & _
                        " SET Params=" & gsStr2Sql(sParams) & _
                        " WHERE MemberID=" & lMemberID & " AND Row=" & rsData.Item("Row").lValue & " AND Col=" & rsData.Item("Col").lValue

                glDBExecute(oClientInfo, sSql)
                rsData.MoveNext()
            Loop

            Return True
        Catch ex As Exception
            ' The exception is logged and not rethrown. The function then ends without a Return
            ' and yields False.
            oClientInfo.LogSysEvent("Error in gbSetParams:" & _
                                    vbCrLf() & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Builds the HTML label the designer shows for one content cell (member, row, col). When
    ''' sActionText is given it is described instead of the stored ActionText, so unsaved text can
    ''' be previewed. Three cases follow: data-code cells (ActionID above 20 or DesignType above 0),
    ''' static text (ActionID 0), and all other cells, which show the stored Content or a text
    ''' preview.
    ''' </summary>
    Public Shared Function gsGetContentDesc(ByVal oClientInfo As ClientInfo, ByVal lMemberID As Integer, _
                                ByVal lRow As Integer, ByVal lCol As Integer, Optional ByVal sActionText As String = "") As String
        Dim sSql As String
        Dim rsData As Recordset
        Dim rsCaptions As Recordset
        Dim asAction() As String

        Dim sContentDesc As String = ""
        Dim bHasSQLStatement As Boolean
        Dim sAction As String = ""
        Dim sFields As String = ""
        Dim sActionCode As String = ""
        Dim sTmp As String = ""

        Dim lMemberTypeID As Integer
        Dim lDesignType As Integer

        ' The member's type determines the design type. Both lookups default to 0, which is
        ' handled as the text design.
        lMemberTypeID = glGetDBValue(oClientInfo, "MemberTypeID", "tdPrintFormMembers", "MemberID=" & lMemberID, 0, wfEnumDataSources.wfDBCurrent)
        lDesignType = glGetDBValue(oClientInfo, "DesignType", "tdPrintFormsMemberTypes", "MemberTypeID=" & lMemberTypeID, 0, wfEnumDataSources.wfDBCurrent)

        sSql = "SELECT * FROM tdPrintFormsMemberContent WHERE MemberID=" & lMemberID & _
                " AND Row=" & lRow & " AND Col=" & lCol
        rsData = grsGetDBRecordsetDirect(oClientInfo, sSql)
        ' With no matching content row the result is an empty string.
        If Not rsData.EOF Then
            ' Or evaluates both sides, so a positive design type takes this path even for ActionID
            ' 0.
            If rsData.Item("ActionID").lValue > 20 Or lDesignType > 0 Then
                If sActionText = "" Then
                    sAction = msGetFieldActions(rsData.Item("ActionText").sValue)
                    ' A "§" anywhere in the action text only adds the SQL query label prefix
                    ' further down.
                    bHasSQLStatement = InStr(1, rsData.Item("ActionText").sValue, "§", True) > 0
                Else
                    sAction = msGetFieldActions(sActionText)
                    bHasSQLStatement = InStr(1, sActionText, "§", True) > 0
                End If
                If sAction = vbNullString Then sAction = ""
                ' Action codes arrive as one ";"-separated string. If it is empty, the
                ' custom-content label or a plain text preview is used instead.
                asAction = Split(sAction, ";")
                If sAction = "" Then
                    If lDesignType = 0 Then 'Text
                        sContentDesc = Dictionary.gsTranslate(oClientInfo, "angepasster Inhalt")
                    Else
                        If sActionText = "" Then
                            sTmp = rsData.Item("ActionText").sValue
                            sActionCode = msConvert2Plain(sTmp)
                        Else
                            sActionCode = msConvert2Plain(sActionText)
                        End If
                        If sActionCode <> "" Then
                            ' The preview shows the first 80 characters of the plain text and
                            ' appends "..." when it is longer. A 100-character text shows 80
                            ' characters plus "...".
                            sContentDesc = Dictionary.gsTranslate(oClientInfo, "Benutzertext") & _
                                "<DIV><font style='font-size=7;Color=white'>" & _
                                Left(sActionCode, 80) & IIf(sActionCode.Length > 80, "...", "") & _
                                "</font></DIV>"
                            sContentDesc = sContentDesc
                        Else
                            sContentDesc = ""
                        End If
                    End If
                Else
                    For lAction As Integer = 0 To asAction.Length - 1
                        ' In text design, a code that contains "_" names a data view field. Only
                        ' the text between the first and second underscore is used as the field
                        ' name.
                        If InStr(1, asAction(lAction), "_", True) > 0 AndAlso lDesignType = 0 Then
                            Dim sDataView As String = ""
                            Dim sFieldName As String = ""
                            ' The view loses its first character and the field its last, and a
                            ' comma cuts off the rest. Example: "#Orders_Amount,2#" gives view
                            ' "Orders" and field "Amount".
                            sDataView = Mid(Split(asAction(lAction), "_")(0), 2)
                            sFieldName = Split(asAction(lAction), "_")(1)
                            sFieldName = Mid(sFieldName, 1, sFieldName.Length - 1)
                            If InStr(1, sFieldName, ",", True) > 0 Then sFieldName = Split(sFieldName, ",")(0)
                            ' InfoView codes are looked up by name in tsInfoViews on the master
                            ' database. Captions are translated, stripped of apostrophes and
                            ' joined with "&nbsp".
                            If sDataView = "InfoView" Then
                                sSql = "SELECT * FROM tsInfoViews WHERE InfoViewName = " & gsStr2Sql(sFieldName)
                                rsCaptions = grsGetDBRecordsetDirect(oClientInfo, sSql, wfEnumDataSources.wfDBMaster)
                                If Not rsCaptions.EOF Then
                                    sFields = sFields & _
                                    IIf(sFields <> "", "&nbsp", "") & _
                                    Replace(Dictionary.gsTranslate(oClientInfo, rsCaptions.Item("InfoviewDesc").sValue), "'", "", True)
                                End If
                            Else
                                sSql = "SELECT * FROM tsDataViewFields " & _
                                        "WHERE DataViewName = " & gsStr2Sql(sDataView) & _
                                        " AND FieldName=" & gsStr2Sql(sFieldName)

                                rsCaptions = grsGetDBRecordsetDirect(oClientInfo, sSql, wfEnumDataSources.wfDBMaster)
                                If Not rsCaptions.EOF Then
                                    sFields = sFields & _
                                    IIf(sFields <> "", "&nbsp", "") & _
                                    Replace(Dictionary.gsTranslate(oClientInfo, rsCaptions.Item("FieldDesc").sValue), "'", "", True)
                                End If
                            End If
                        Else
                            ' Other codes are matched against the actions defined for this member
                            ' type. An unknown code is shown as a custom data code, with "$" and
                            ' apostrophes removed from its quoted text.
                            sActionCode = gsStr2Sql(asAction(lAction))
                            sSql = "SELECT * FROM tdPrintFormsActions " & _
                                "WHERE ActionText = " & sActionCode & _
                                " AND MemberTypeID=" & lMemberTypeID

                            rsCaptions = grsGetDBRecordsetDirect(oClientInfo, sSql)
                            If rsCaptions.EOF Then
                                sFields = sFields & _
                                (IIf(sFields <> "", "&nbsp", "")) & _
                                Dictionary.gsTranslate(oClientInfo, "benutzerdef. DataCode") & _
                                "(" & Replace(Replace(sActionCode, "$", "", True), "'", "", True) & ")"
                            Else
                                ' Several matching actions are joined with ",<br>", unlike the
                                ' "&nbsp" separator used for field captions.
                                Do While Not rsCaptions.EOF
                                    If sFields <> "" Then sFields = sFields & ",<br>"
                                    sFields = sFields & _
                                    (Dictionary.gsTranslate(oClientInfo, rsCaptions.Item("ActionDesc").sValue))
                                    rsCaptions.MoveNext()
                                Loop
                            End If
                        End If
                    Next
                    ' If no code produced a caption, only the generic custom data code label is
                    ' returned, without a text preview.
                    If sFields = "" Then
                        sContentDesc = Dictionary.gsTranslate(oClientInfo, "benutzerdef. DataCode")
                    Else
                        If lDesignType = 0 Then
                            If bHasSQLStatement Then
                                sFields = Dictionary.gsTranslate(oClientInfo, "SQL-Datenabfrage") & _
                                        ",<br>" & _
                                        sFields
                            End If
                        End If
                        If sActionText = "" Then
                            sTmp = rsData.Item("ActionText").sValue
                            sActionCode = msConvert2Plain(sTmp)
                            ' msRemoveDataCodes drops the codes, so the preview shows only the
                            ' literal text around them.
                            sActionCode = msRemoveDataCodes(sActionCode)
                        Else
                            sActionCode = msConvert2Plain(sActionText)
                            sActionCode = msRemoveDataCodes(sActionCode)
                        End If
                        If sActionCode <> "" Then
                            sFields = sFields & "<DIV><font style='font-size=7;Color=white'>" & _
                                Left(sActionCode, 80) & IIf(sActionCode.Length > 80, "...", "") & _
                                "</font></DIV>"
                        End If
                        sContentDesc = sFields
                    End If
                End If
            ElseIf rsData.Item("ActionID").lValue = 0 Then
                ' Statische Daten/Text
                If sActionText = "" Then
                    sTmp = rsData.Item("ActionText").sValue
                    sActionCode = msConvert2Plain(sTmp)
                Else
                    sActionCode = msConvert2Plain(sActionText)
                End If
                ' Static text shows "Benutzertext" with the preview. If the plain text is empty,
                ' the result stays empty.
                If sActionCode <> "" Then
                    sContentDesc = Dictionary.gsTranslate(oClientInfo, "Benutzertext") & _
                        "<DIV><font style='font-size=7;Color=white'>" & _
                        Left(sActionCode, 80) & IIf(sActionCode.Length > 80, "...", "") & _
                        "</font></DIV>"
                End If
            Else
                'Nur für Print designer
                If lDesignType = 0 Then 'Text
                    ' DesignType is never above 0 in this branch. At 0 the stored Content column
                    ' is returned as it is, without translation or preview.
                    sContentDesc = rsData.Item("Content").sValue
                Else
                    ' Negative design types get the same "Benutzertext" preview as static text,
                    ' and empty plain text leaves the result empty.
                    If sActionText = "" Then
                        sTmp = rsData.Item("ActionText").sValue
                        sActionCode = msConvert2Plain(sTmp)
                    Else
                        sActionCode = msConvert2Plain(sActionText)
                    End If
                    If sActionCode <> "" Then
                        sContentDesc = Dictionary.gsTranslate(oClientInfo, "Benutzertext") & _
                            "<DIV><font style='font-size=7;Color=white'>" & _
                            Left(sActionCode, 80) & IIf(sActionCode.Length > 80, "...", "") & _
                            "</font></DIV>"
                        sContentDesc = sContentDesc
                    Else
                    End If
                End If
            End If
        End If
        Return sContentDesc
    End Function
End Class
