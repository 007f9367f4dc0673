' Shared helpers that edit print form layouts, where each section (MemberID) is stored in
' tdPrintFormsMemberContent as a grid of cells keyed by Row and Col, and each cell's Params string
' holds tagged values such as ColSpan and RowHeight. IDs arrive as strings and are forced through
' glCInt and gsCStr before they are spliced into SQL text. The column helpers shift neighbouring
' cells whenever they insert or delete one, so that column numbers in a row stay free of gaps.
' Split and merge are built on gbInsertSectionCol and gbDelSectionField. The rest copy, delete or
' check sections and forms and link sections into forms through tdPrintFormsSettings.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Main

Partial Public Class ToolFunctions

#Region "Private constants and variables"

#End Region


#Region "Section- and forms functions"

    ''' <summary>
    ''' Inserts a new column after sCurrCol in every row of the section, then closes any column gaps
    ''' left in each row. When bCopy is True, each new cell takes its Params from the current cell,
    ''' with RowHeight replaced by that row's own value. Any exception is logged and rethrown.
    ''' </summary>
    Public Shared Function gbInsertSectionCol(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sMemberID As String, ByVal sCurrRow As String, ByVal sCurrCol As String, Optional ByVal sDesignType As String = "0", Optional ByVal bCopy As Boolean = True) As Boolean
        Dim lRow As Integer
        Dim lMaxCol As Integer
        Dim lCol As Integer
        Dim lMaxRow As Integer
        Dim oRs As Sys.Data.Recordset
        Dim sWhere As String
        Dim sParam As String
        Dim sSQL As String
        Dim sRowHeight As String
        Dim lMove As Integer
        Dim lStartCol As Integer
        Dim lEndCol As Integer
        Try
            ' Round-tripping through an integer means only a number can reach the SQL strings
            ' built below.
            sMemberID = gsCStr(glCInt(sMemberID))
            sCurrRow = gsCStr(glCInt(sCurrRow))
            sCurrCol = gsCStr(glCInt(sCurrCol))

            ' MaxRow bounds both row loops, which assume rows numbered from 1. With no rows it is
            ' 0, so nothing is inserted and the method still returns True.
            sSQL = "SELECT Max(Row) AS MaxRow FROM tdPrintFormsMemberContent WHERE MemberID=" & sMemberID
            oRs = grsGetDBRecordsetDirect(oClientInfo, sSQL)
            If Not (oRs.EOF) Then
                lMaxRow = oRs.Fields("MaxRow").lValue
            Else
                lMaxRow = 0
            End If
            oRs.Close()

            ' The shift runs across all rows, not only sCurrRow, so position sCurrCol+1 is free in
            ' every row before the inserts.
            sSQL = "Update tdPrintFormsMemberContent  SET Col=Col +1  WHERE Col >" & sCurrCol & " AND MemberID = " & sMemberID
            glDBExecute(oClientInfo, sSQL)

            sWhere = " Row=" & sCurrRow & " AND Col=" & sCurrCol & " AND MemberID=" & sMemberID
            ' The clicked cell's Params are read once and serve as the template for every inserted
            ' cell.
            sParam = gsGetDBValue(oClientInfo, "Params", "tdPrintFormsMemberContent", sWhere)
            For lRow = 1 To lMaxRow
                sSQL = "INSERT tdPrintFormsMemberContent (MemberID,Row,Col,Content,ActionID,Align,Params) VALUES ($1$,$2$,$3$,'$4$',$5$,'$6$','$7$')"
                sSQL = Replace(sSQL, "$1$", CStr(glCInt(sMemberID)))
                sSQL = Replace(sSQL, "$2$", CStr(lRow))
                sSQL = Replace(sSQL, "$3$", CStr(glCInt(sCurrCol) + 1))
                sSQL = Replace(sSQL, "$4$", "&nbsp;")
                sSQL = Replace(sSQL, "$5$", "0")
                sSQL = Replace(sSQL, "$6$", csDefAlign)
                sWhere = " Row=" & CStr(lRow) & " AND Col=" & 1 & " AND MemberID=" & sMemberID
                ' RowHeight is read from column 1 of each row, or from csDefParamsElse if that
                ' cell is missing, so the new cell keeps its own row's height rather than the
                ' clicked row's.
                sRowHeight = gsGetTagValue(gsGetDBValue(oClientInfo, "Params", "tdPrintFormsMemberContent", sWhere, csDefParamsElse), "RowHeight")
                ' With bCopy False the new cell gets empty Params. Single quotes are doubled so
                ' they survive inside the SQL literal.
                sSQL = Replace(sSQL, "$7$", Replace(IIf(bCopy, gsSetTagValue(sParam, "RowHeight", sRowHeight), ""), "'", "''"))
                ' This per-insert result is overwritten by the unconditional True after the
                ' compaction pass.
                If glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfRead_data) > 0 Then
                    gbInsertSectionCol = True
                Else
                    gbInsertSectionCol = False
                End If
            Next


            ' Compaction pass. For each row, the cell count gives the column range to check. At
            ' the first missing column, every later cell moves left by the distance to the next
            ' existing column. Example: a row with cells at columns 1 and 3 has a count of 2.
            ' Column 2 is empty and Min(Col) above 2 is 3, so lMove is 1 and column 3 becomes
            ' column 2.
            For lRow = 1 To lMaxRow
                sWhere = " Row=" & CStr(lRow) & " AND MemberID=" & sMemberID
                lMaxCol = glGetDBCount(oClientInfo, "tdPrintFormsMemberContent", sWhere, "*", Sys.Data.PublicEnums.wfEnumDataSources.wfRead_data)
                For lCol = 1 To lMaxCol
                    sWhere = " Row=" & CStr(lRow) & " AND Col=" & CStr(lCol) & " AND MemberID=" & sMemberID
                    If glGetDBCount(oClientInfo, "tdPrintFormsMemberContent", sWhere, "*", Sys.Data.PublicEnums.wfEnumDataSources.wfRead_data) = 0 Then
                        lStartCol = lCol
                        sWhere = " Row=" & CStr(lRow) & " AND Col>" & CStr(lCol) & " AND MemberID=" & sMemberID
                        lEndCol = glGetDBValue(oClientInfo, "Min(Col)", "tdPrintFormsMemberContent", sWhere, 0)
                        ' With no later cell in the row, lMove becomes 0 and the update that
                        ' follows changes nothing.
                        If lEndCol = 0 Then
                            lEndCol = lStartCol
                        End If
                        lMove = lEndCol - lStartCol
                        sSQL = "Update tdPrintFormsMemberContent  SET Col=Col-" & lMove & " WHERE Col >" & CStr(lCol) & " AND  Row =" & CStr(lRow) & " AND MemberID = " & sMemberID
                        glDBExecute(oClientInfo, sSQL)
                    End If
                Next
            Next
            gbInsertSectionCol = True

        Catch oEx As Exception
            oClientInfo.LogSysEvent("Error in gbInsertSectionCol:" & vbCrLf & oEx.Message)
            Throw oEx
        End Try

    End Function

    ''' <summary>
    ''' Splits the cell at (sRow, sCol) into two by inserting a whole new column after sCol. In
    ''' every other row, the cell at sCol is then widened by one ColSpan and the empty cell just
    ''' inserted there is removed again, so only sRow gains a real extra cell.
    ''' </summary>
    Public Shared Function gbSplitField(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sMemberID As String, ByVal sRow As String, ByVal sCol As String, Optional ByVal sDesignType As String = "0") As Boolean
        Dim lPos As Integer
        Dim sCols As String = ""
        Dim sParam As String
        Dim sSQL As String
        Dim sColSpan As String
        Try
            sMemberID = gsCStr(glCInt(sMemberID))
            sRow = gsCStr(glCInt(sRow))
            sCol = gsCStr(glCInt(sCol))

            ' bCopy is False, so the inserted cells start with empty Params.
            gbInsertSectionCol(oClientInfo, sMemberID, sRow, sCol, sDesignType, False)

            sSQL = "SELECT * FROM tdPrintFormsMemberContent WHERE MemberID=" & sMemberID & " AND Row<>" & sRow & " AND Col=" & sCol
            Dim ors As Sys.Data.Recordset = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
            Do While Not (ors.EOF)
                sColSpan = gsGetTagValue(ors.Fields("Params").sValue(), "ColSpan")
                If sColSpan = "" Then
                    sColSpan = "1"
                End If
                ' A missing ColSpan counts as 1. Example: no tag becomes ColSpan 2, and ColSpan 3
                ' becomes 4.
                sParam = gsSetTagValue(ors.Fields("Params").sValue(), "ColSpan", CStr(glCInt(sColSpan) + 1))
                sSQL = "UPDATE tdPrintFormsMemberContent SET Params='" & Replace(sParam, "'", "''") & "'  WHERE Row=" & CStr((ors.Fields("Row").lValue)) & " AND Col= " & CStr((ors.Fields("Col").lValue)) & " AND MemberID=" & sMemberID
                glDBExecute(oClientInfo, sSQL)
                sCols = sCols & IIf(sCols <> "", ",", "") & (ors.Fields("Row").lValue)
                ors.MoveNext()
            Loop
            ors.Close()

            ' The rows collected above are exactly those whose sCol cell was widened.
            ' gbDelSectionField removes their new cell at sCol+1 and shifts later cells back left.
            Dim sFields() As String = Split(sCols, ",")
            For lPos = 0 To UBound(sFields)
                gbDelSectionField(oClientInfo, sMemberID, sFields(lPos), glCInt(sCol) + 1)
            Next
            gbSplitField = True
        Catch oEx As Exception
            oClientInfo.LogSysEvent("Error in gbSplitField:" & vbCrLf & oEx.Message)
            Throw oEx
        End Try
    End Function


    ''' <summary>
    ''' Merges the cell at (sRow, sCol) with the following cells up to column sCol+lCount into a
    ''' single cell. Content and ActionText are concatenated in column order, and the ColSpans are
    ''' summed into the first cell's Params.
    ''' </summary>
    Public Shared Function gbMergeField( _
    ByVal oClientInfo As Sys.Data.ClientInfo, _
    ByVal sMemberID As String, _
    ByVal sRow As String, _
    ByVal sCol As String, _
    Optional ByVal sDesignType As String = "0", _
    Optional ByVal lCount As Integer = 1 _
    ) As Boolean


        Dim lPos As Integer
        Dim lColSpan As Integer
        Dim sParam As String
        Dim sColSpan As String = ""
        Dim sContent As String
        Dim sCols As String = ""
        Dim sWhere As String
        Dim sCol1Params As String
        Dim sActionText As String = ""
        Dim sSQL As String
        sContent = ""
        Try
            sMemberID = gsCStr(glCInt(sMemberID))
            sRow = gsCStr(glCInt(sRow))
            sCol = gsCStr(glCInt(sCol))

            lColSpan = 0


            ' The range is inclusive at both ends, so the default lCount of 1 covers two cells:
            ' sCol and sCol+1.
            sSQL = "SELECT * FROM tdPrintFormsMemberContent WHERE MemberID=" & sMemberID & " AND Row=" & sRow & " AND Col>=" & sCol & " AND Col<=" & CStr(glCInt(sCol) + lCount) & " ORDER BY Col"
            Dim ors As Sys.Data.Recordset = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)
            Do While Not (ors.EOF)
                sContent = sContent & ors.Fields("Content").sValue()
                sActionText = sActionText & ors.Fields("ActionText").sValue()
                sColSpan = gsGetTagValue(ors.Fields("Params").sValue(), "ColSpan")
                If sColSpan = "" Then
                    sColSpan = "1"
                End If
                ' Missing ColSpan tags count as 1. Example: spans of 1 and 2 give lColSpan 3, and
                ' the surviving cell is written with ColSpan=3.
                lColSpan = lColSpan + glCInt(sColSpan)
                ' Only columns after sCol are queued for deletion. The sCol cell itself survives
                ' and is updated below.
                If ors.Fields("Col").lValue > glCInt(sCol) Then
                    sCols = sCols & IIf(sCols <> "", ",", "") & (ors.Fields("Col").lValue)
                End If
                ors.MoveNext()
            Loop

            ' Because of ORDER BY Col, the first record is the lowest column in range, which is
            ' the cell that keeps the merged Params.
            ors.MoveFirst()
            sCol1Params = gsSetTagValue(ors.Fields("Params").sValue(), "ColSpan", CStr(lColSpan))
            ors.Close()
            Dim sFields() As String = Split(sCols, ",")
            ' Deleting from the highest column down matters because gbDelSectionField shifts later
            ' cells left after each delete. Going downward keeps the remaining queued column
            ' numbers pointing at the intended cells.
            For lPos = UBound(sFields) To 0 Step -1
                gbDelSectionField(oClientInfo, sMemberID, sRow, sFields(lPos))
            Next
            ' The surviving cell receives the combined ColSpan, Content and ActionText in a single
            ' update, after the other cells are gone.
            sSQL = "UPDATE tdPrintFormsMemberContent  SET Params='" & Replace(sCol1Params, "'", "''") & "',  Content='" & Replace(sContent, "'", "''") & _
            "',  ActionText='" & Replace(sActionText, "'", "''") & "'  WHERE Row=" & CStr(sRow) & " AND Col= " & CStr(sCol) & " AND MemberID=" & sMemberID
            glDBExecute(oClientInfo, sSQL)
            gbMergeField = True
        Catch oEx As Exception
            oClientInfo.LogSysEvent("Error in gbMergeField:" & vbCrLf & oEx.Message)
            Throw oEx
        End Try

    End Function


    ''' <summary>
    ''' Removes one cell and shifts the rest of its row left by one. If the cell is the only one in
    ''' its row, the whole row is removed through gbDeleteSectionRow instead. The method returns
    ''' False only when that row delete fails. It has no handler of its own, so exceptions reach the
    ''' caller unlogged.
    ''' </summary>
    Public Shared Function gbDelSectionField(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sMemberID As String, ByVal sRow As String, ByVal sCol As String) As Boolean

        Dim sWhere As String
        Dim nCount As Integer

        sMemberID = gsCStr(glCInt(sMemberID))
        sRow = gsCStr(glCInt(sRow))
        sCol = gsCStr(glCInt(sCol))

        sWhere = " Row=" & sRow & " AND MemberID=" & sMemberID
        nCount = glGetDBCount(oClientInfo, "tdPrintFormsMemberContent", sWhere, "*", Sys.Data.PublicEnums.wfEnumDataSources.wfRead_data)
        ' A row with a single cell would be left empty, so it is handed to gbDeleteSectionRow
        ' rather than leaving a cell-less row behind.
        If nCount = 1 Then
            If gbDeleteSectionRow(oClientInfo, sMemberID, sRow, sCol) Then
                gbDelSectionField = True
            Else
                Exit Function
            End If
        Else
            sWhere = " Row=" & sRow & " AND Col=" & sCol & " AND MemberID=" & sMemberID
            glDBDelete(oClientInfo, "tdPrintFormsMemberContent", sWhere)
            ' This closes the gap left by the delete. Example: deleting column 2 of a 4-cell row
            ' renumbers columns 3 and 4 to 2 and 3.
            sWhere = "UPDATE tdPrintFormsMemberContent  SET COL=COL-1  WHERE  Row=" & sRow & " AND Col >" & sCol & " AND MemberID=" & sMemberID
            glDBExecute(oClientInfo, sWhere)
            gbDelSectionField = True
        End If

    End Function

    ''' <summary>
    ''' Inserts one empty cell directly after (sRow, sCol), shifting later cells in that row only to
    ''' the right. It returns False when the reference cell does not exist or the insert affects no
    ''' rows. With bCopy True, the new cell copies the reference cell's Params.
    ''' </summary>
    Public Shared Function gbInsertSectionField( _
    ByVal oClientInfo As Sys.Data.ClientInfo, _
    ByVal sMemberID As String, _
    ByVal sRow As String, _
    ByVal sCol As String, _
    Optional ByVal bCopy As Boolean = False, _
    Optional ByVal sDesignType As String = "0" _
    ) As Boolean

        Dim sWhere As String = ""
        Dim sSQL As String
        Dim oRs As Sys.Data.Recordset

        sMemberID = gsCStr(glCInt(sMemberID))
        sRow = gsCStr(glCInt(sRow))
        sCol = gsCStr(glCInt(sCol))

        sSQL = "SELECT * FROM tdPrintFormsMemberContent  WHERE Row=" & sRow & " AND Col=" & sCol & " AND MemberID=" & sMemberID
        oRs = grsGetDBRecordsetDirect(oClientInfo, sSQL)
        Try
        ' Without a reference cell there is nothing to copy MemberID and Row from, so nothing is
        ' changed.
        If oRs.EOF Then
            gbInsertSectionField = False
        Else
            sSQL = "UPDATE tdPrintFormsMemberContent  SET COL=COL+1  WHERE  Row=" & sRow & " AND Col >" & sCol & " AND MemberID=" & sMemberID
            glDBExecute(oClientInfo, sSQL)
            ' The new cell has ActionID 0, an empty ActionText, a single-space Content and Align
            ' '-1;-1'. Its Col is the reference cell's Col plus 1, which the shift above has just
            ' freed.
            sSQL = "INSERT tdPrintFormsMemberContent (MemberID,Row,Col,ActionID,ActionText,Content,Align,Params) VALUES  ( " & _
            gsCStr(oRs.Item("MemberID")) & " , " & _
            gsCStr(oRs.Item("Row")) & " , " & _
            gsCStr(oRs.Item("Col").lValue + 1) & " , 0 ,'' ,' ' ,'-1;-1' ," & _
            "'" & Replace(IIf(bCopy, oRs.Item("Params").sValue, ""), "'", "''") & "'  )"
            If glDBExecute(oClientInfo, sSQL) > 0 Then
                gbInsertSectionField = True
            Else
                gbInsertSectionField = False
            End If
        End If
        Finally
            ' The recordset is closed in Finally so it is released whether the insert succeeds,
            ' fails or throws.
            oRs.Close()
        End Try
    End Function


    ''' <summary>
    ''' Deletes column sCurrCol from every row of the section and shifts higher columns left by one.
    ''' sCurrRow plays no part in the SQL.
    ''' </summary>
    Public Shared Function gbDeleteSectionCol(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sMemberID As String, ByVal sCurrRow As String, ByVal sCurrCol As String) As Boolean
        Dim oRs As Sys.Data.Recordset = Nothing
        Dim sSQL As String
        Try
            sMemberID = gsCStr(glCInt(sMemberID))
            sCurrCol = gsCStr(glCInt(sCurrCol))

            sSQL = "DELETE tdPrintFormsMemberContent  WHERE Col= " & sCurrCol & " AND MemberID=" & sMemberID
            ' The result is True only if at least one cell was deleted. The shift still runs when
            ' nothing matched.
            gbDeleteSectionCol = glDBExecute(oClientInfo, sSQL) > 0
            sSQL = "Update tdPrintFormsMemberContent  SET Col=Col -1  WHERE Col >" & sCurrCol & " AND MemberID = " & sMemberID
            glDBExecute(oClientInfo, sSQL)

        Catch oEx As Exception
            oClientInfo.LogSysEvent("Error in gbDeleteSectionCol:" & vbCrLf & oEx.Message)
            Throw oEx
        End Try

    End Function

    ''' <summary>
    ''' Delegates to the PrintServices Section copier after converting the ID to an integer, and
    ''' returns that call's result.
    ''' </summary>
    Public Shared Function gnCopySection(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sMemberID As String, ByVal sNewMemberName As String) As Integer
        Return BusinessTasks.PrintServices.Section.glCopySection(oClientInfo, Sys.Tools.DataTypeFunctions.glCInt(sMemberID), sNewMemberName)
    End Function

    ''' <summary>
    ''' Delegates to the PrintServices Form copier with the integer form ID. bCopySections is passed
    ''' through unchanged.
    ''' </summary>
    Public Shared Function gnCopyForm(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sFormIDFrom As String, ByVal sFormName As String, Optional ByVal bCopySections As Boolean = False) As Integer
        Return BusinessTasks.PrintServices.Form.glCopyForm(oClientInfo, Sys.Tools.DataTypeFunctions.glCInt(sFormIDFrom), sFormName, bCopySections)
    End Function

    ''' <summary>
    ''' Deletes a section's header row in tdPrintFormMembers and all of its cells. A section still
    ''' referenced by any form in tdPrintFormsSettings is left alone, and the method returns False.
    ''' </summary>
    Public Shared Function gbDeleteSection(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sMemberID As String) As Boolean
        Dim sSQL As String
        Try
            sMemberID = gsCStr(glCInt(sMemberID))

            'Do not delete members that are attached to a form
            If glGetDBCount(oClientInfo, "tdPrintFormsSettings", "MemberID=" & sMemberID, "FormID", wfEnumDataSources.wfRead_data) > 0 Then
                Exit Function
            End If
            'delete the member
            sSQL = "DELETE tdPrintFormMembers  WHERE MemberID=" & sMemberID
            gbDeleteSection = glDBExecute(oClientInfo, sSQL) > 0
            sSQL = "DELETE tdPrintFormsMemberContent  WHERE MemberID=" & sMemberID
            ' Both deletes must affect rows for True, so a section with no cells is removed but
            ' still reports False.
            gbDeleteSection = gbDeleteSection And (glDBExecute(oClientInfo, sSQL) > 0)

        Catch oEx As Exception
            oClientInfo.LogSysEvent("Error in gbDeleteSection:" & vbCrLf & oEx.Message)
            Throw oEx
        End Try

    End Function

    ''' <summary>
    ''' Removes the form's section assignments and then the form row. The result is True only when
    ''' both deletes affect rows, so a form with no assigned sections reports False even though it
    ''' is deleted.
    ''' </summary>
    Public Shared Function gbDeleteForm(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sFormID As String) As Boolean
        Dim sSQL As String
        Try
            sFormID = gsCStr(glCInt(sFormID))

            sSQL = "DELETE tdPrintFormsSettings  WHERE FormID=" & sFormID
            gbDeleteForm = glDBExecute(oClientInfo, sSQL) > 0
            sSQL = "DELETE tdPrintForms  WHERE FormID=" & sFormID
            gbDeleteForm = gbDeleteForm And (glDBExecute(oClientInfo, sSQL) > 0)
        Catch oEx As Exception
            oClientInfo.LogSysEvent("Error in gbDeleteForm:" & vbCrLf & oEx.Message)
            Throw oEx
        End Try

    End Function

    ''' <summary>
    ''' Checks four places in turn for references to the form: print batches, customers, suppliers
    ''' and print variant configuration. On the first hit it adds a translated message to
    ''' oClientInfo.oErrors and returns True. When nothing matches, it returns False.
    ''' </summary>
    Public Shared Function gbCheckFormIsUsed(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sFormID As String) As Boolean
        Dim oRs As Sys.Data.Recordset
        Dim sSQL As String
        Try
            ' Print batches keep the form ID inside their Parameter text as a <FormID>n</FormID>
            ' element, so the match is a LIKE on that exact fragment. Example: ID 12 matches
            ' '%<FormID>12</FormID>%' but not 120.
            sSQL = "select * from tsprintbatch where Parameter like '%<FormID>" & glCInt(sFormID) & "</FormID>%'"
            oRs = grsGetDBRecordsetDirect(oClientInfo, sSQL)
            If Not oRs.EOF Then
                oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Dieses Formular wird noch in einem Druckstapel verwendet und kann daher nicht gelöscht werden."))
                oRs.Close()
                Return True
            End If
            oRs.Close()

            sSQL = "select * from tdCustomers WHERE PrintVariants=" & glCInt(sFormID)
            oRs = grsGetDBRecordsetDirect(oClientInfo, sSQL)
            If Not oRs.EOF Then
                oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Dieses Formular wird noch bei Kunden verwendet und kann daher nicht gelöscht werden."))
                oRs.Close()
                Return True
            End If
            oRs.Close()

            sSQL = "select * from tdSuppliers WHERE PrintVariants=" & glCInt(sFormID)
            oRs = grsGetDBRecordsetDirect(oClientInfo, sSQL)
            If Not oRs.EOF Then
                oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Dieses Formular wird noch bei Lieferanten verwendet und kann daher nicht gelöscht werden."))
                oRs.Close()
                Return True
            End If
            oRs.Close()

            sSQL = "select * from tdPrintVariantsConfig WHERE FormID=" & glCInt(sFormID)
            oRs = grsGetDBRecordsetDirect(oClientInfo, sSQL)
            If Not oRs.EOF Then
                oClientInfo.oErrors.bAdd(gsTranslate(oClientInfo, "Dieses Formular wird noch in den Druckvorgaben verwendet und kann daher nicht gelöscht werden."))
                oRs.Close()
                Return True
            End If
            oRs.Close()

        Catch oEx As Exception
            oClientInfo.LogSysEvent("Error in gbCheckFormIsUsed:" & vbCrLf & oEx.Message)
            Throw oEx
        End Try

    End Function

#End Region


#Region "Forms badblocks functions"

    ''' <summary>
    ''' Assigns section sMemberID to position sSequence of form sFormID. An existing entry at that
    ''' position is overwritten; otherwise a new one is inserted. The method returns False without
    ''' writing when the section does not exist in tdPrintFormMembers. After the write it returns
    ''' True whatever row count the execute reports.
    ''' </summary>
    Public Shared Function gbSetFormMember(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sFormID As String, ByVal sMemberID As String, ByVal sSequence As String, Optional ByVal sDesignType As String = "0", Optional ByVal sPageDisplayParams As String = "") As Boolean

        Try
            sFormID = gsCStr(glCInt(sFormID))
            sMemberID = gsCStr(glCInt(sMemberID))
            sSequence = gsCStr(glCInt(sSequence))

            Dim sWhere = "MemberID=" & sMemberID
            If glGetDBCount(oClientInfo, "tdPrintFormMembers", sWhere, "*", wfEnumDataSources.wfRead_data) = 0 Then
                Exit Function
            End If
            sWhere = "Sequence=" & gsCStr(sSequence) & " AND FormID=" & sFormID
            Dim sSQL As String
            If glGetDBCount(oClientInfo, "tdPrintFormsSettings", sWhere, "*", wfEnumDataSources.wfRead_data) > 0 Then
                ' PageDisplayParams is written only when a value is given, so an empty argument
                ' keeps the stored value on update and omits the column on insert.
                sSQL = "UPDATE tdPrintFormsSettings SET MemberID=" & sMemberID & IIf(sPageDisplayParams <> "", ", PageDisplayParams=" & DataTools.gsStr2Sql(sPageDisplayParams), "") & " WHERE " & sWhere
            Else
                If sPageDisplayParams = "" Then
                    sSQL = "INSERT tdPrintFormsSettings ( FormID,MemberID,Sequence ) VALUES (" & sFormID & "," & sMemberID & "," & sSequence & ")"
                Else
                    sSQL = "INSERT tdPrintFormsSettings ( FormID,MemberID,Sequence,PageDisplayParams ) VALUES (" & sFormID & "," & sMemberID & "," & sSequence & "," & DataTools.gsStr2Sql(sPageDisplayParams) & ")"
                End If
            End If
            glDBExecute(oClientInfo, sSQL, PublicEnums.wfEnumDataSources.wfRead_data)
            gbSetFormMember = True
        Catch oEx As Exception
            oClientInfo.LogSysEvent("Error in gbSetFormMember:" & vbCrLf & oEx.Message)
            Throw oEx
        End Try
    End Function


#End Region

End Class
