' Builds a paged report of accounting-transfer batch items through the IRptInterface members. The
' body query and the page count use the same join from msGetTables and the same filter from
' msGetClause, so the rows shown and the pages counted agree. Parameters arrive as an XML string
' and are read with gsGetXMLText. Each row returns its batch ID as rptGroupValue, and
' gsGetRptInfoString turns an RptGroupValue back into a group label.
Imports dorrador.Sys.Main.PublicEnums
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools.Strings
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Xml
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicTypes
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums

Public Class BatchReport
    Implements IRptInterface


#Region "IRptInterface"

    Private Function gsGetRptCaption(oClientInfo As ClientInfo, sParams As String) As String Implements IRptInterface.gsGetRptCaption
        gsGetRptCaption = gsTranslate(oClientInfo, "Übergabeprotokoll")
    End Function

    Private Function gsGetRptInfoString(oClientInfo As ClientInfo, sParams As String, nInfoString As wfEnumRptInfoStrings) As String Implements IRptInterface.gsGetRptInfoString
        Dim lBatchID As Integer
        Dim sBatchDesc As String

        gsGetRptInfoString = ""
        Select Case nInfoString
            Case wfEnumRptInfoStrings.wfRptGroupLabel
                ' A group value of 0 gets the direct-transfer label. Any other ID is looked up in
                ' the batches table, and a batch with an empty description leaves the label empty.
                lBatchID = CInt(gsGetXMLText(sParams, "RptGroupValue"))
                If lBatchID = 0 Then
                    gsGetRptInfoString = gsTranslate(oClientInfo, "Direktübergabe")
                Else
                    sBatchDesc = gsGetDBValue(oClientInfo, "BatchDesc", "tdTransferAccountingBatches", "BatchID=" & lBatchID)
                    If sBatchDesc <> "" Then gsGetRptInfoString = gsTranslate(oClientInfo, "Übergabestapel:") & " " & sBatchDesc
                End If
        End Select
    End Function

    Private Function goGetRptHeader(oClientInfo As ClientInfo, sParams As String) As clsRptHeader Implements IRptInterface.goGetRptHeader
        Dim oHeader As New clsRptHeader

        'Zeile wird als Gruppe ausgegeben -> Koordinaten am Grid nicht
        'erforderlich ( wie in Fakturierungswizard )
        With oHeader
            ' The six columns follow, in order, the visible columns of grsGetRptBody: type,
            ' number, status, date, error and external ID. The group value and the hidden columns
            ' have no header entry, so a column added or moved in the query must be mirrored here.
            .gAddItem("100", "Typ")
            .gAddItem("80", "Belegnummer")
            .gAddItem("80", "Status")
            .gAddItem("80", "Datum")
            .gAddItem("*", "Fehlermeldung")
            .gAddItem("60", "Externe ID")
            .gbTranslateDescriptions(oClientInfo)
        End With
        goGetRptHeader = oHeader
    End Function

    Private Function grsGetRptBody(oClientInfo As ClientInfo, sParams As String, lPage As Integer) As Recordset Implements IRptInterface.grsGetRptBody
        Dim sSelect As String, sTables As String, sClause As String
        Dim lPageSize As Integer
        Dim rs As Recordset
        Dim sGroupSort As String

        lPageSize = glGetPageSize(oClientInfo, wfEnumPageSize.wfTabReportPreviewRows)
        ' The first CASE takes the document number from the table matching ItemType. For types 8
        ' and 9, ItemID holds the open-item sub ID, so the number is fetched from the main record
        ' through the sub table. Any other type, like any status outside 1 to 3, yields NULL. For
        ' example, ItemType 2 with ItemID 57 gives the OrderNumber of purchase order 57 and
        ' hiddenEntity 'PurchaseOrders'.
        sSelect = _
            "abi.BatchID AS rptGroupValue, " & _
            " t.TypeDesc, " & _
            " a.ItemID AS Entity_hiddenEntity, " & _
            " CASE a.ItemType " & _
            " WHEN 1 THEN " & _
            "(SELECT so.OrderNumber FROM tdSalesOrders so " & _
            "WHERE a.ItemID=so.OrderID) " & _
            " WHEN 2 THEN " & _
            "(SELECT po.OrderNumber FROM tdPurchaseOrders po " & _
            "WHERE a.ItemID=po.OrderID) " & _
            " WHEN 8 THEN " & _
            "(SELECT m.OpenItemNr FROM tdOpenItemsDebtMain m " & _
            "INNER JOIN tdOpenItemsDebtSub s " & _
            " ON m.OpenItemID=s.OpenItemID " & _
            "WHERE a.ItemID=s.OpenItemSubID) " & _
            " WHEN 9 THEN " & _
            "(SELECT m.OpenItemNr FROM tdOpenItemsCredMain m " & _
            "INNER JOIN tdOpenItemsCredSub s " & _
            " ON m.OpenItemID=s.OpenItemID " & _
            "WHERE a.ItemID=s.OpenItemSubID) " & _
            " END AS OrderNumber, " & _
            " CASE abi.TransferStatus " & _
            "WHEN 1 THEN " & gsStr2Sql(gsTranslate(oClientInfo, "Verarbeitet")) & _
            "                         WHEN 2 THEN " & gsStr2Sql(gsTranslate(oClientInfo, "Fehlerhaft")) & _
            "                         WHEN 3 THEN " & gsStr2Sql(gsTranslate(oClientInfo, "Zurückgesetzt")) & _
            " END, " & _
            " abi.TransferDate,abi.ErrorMessage, abi.ExternalID, " & _
            " a.ItemType as hiddenItemType, " & _
            " CASE a.ItemType WHEN 1 THEN 'SalesOrders'" & _
            "                 WHEN 2 THEN 'PurchaseOrders'" & _
            "                 WHEN 8 THEN 'OpenItemsDebtSub'" & _
            "                 WHEN 9 THEN 'OpenItemsCredSub'" & _
            "                 ELSE '' END AS hiddenEntity "

        sTables = msGetTables(oClientInfo)
        sClause = msGetClause(oClientInfo, sParams)
        ' Sorting by BatchID first keeps each batch's items together under one group. BatchItemID
        ' then fixes the order within a batch, so paging returns consistent slices.
        sGroupSort = "abi.BatchID,abi.BatchItemID"
        ' The optional argument is left empty and sGroupSort is passed as the sort, with the same
        ' page size that glGetRptPageCount uses.
        rs = grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sSelect, _
        sTables, sClause, , sGroupSort)
        grsGetRptBody = rs
    End Function

    ''' <summary>
    ''' Has no body, so no report footer is produced and the function returns Nothing.
    ''' </summary>
    Private Function goGetRptFooter(oClientInfo As ClientInfo, sParams As String, ByRef sRepeatParam As String) As clsRptFooter Implements IRptInterface.goGetRptFooter

    End Function

    Private Function glGetRptPageCount(oClientInfo As ClientInfo, sParams As String, ByRef sInfoText As String) As Integer Implements IRptInterface.glGetRptPageCount
        Dim lRecordCount As Integer
        Dim lPageSize As Integer
        Dim lPageCount As Integer

        lPageSize = glGetPageSize(oClientInfo, wfEnumPageSize.wfTabReportPreviewRows)

        lRecordCount = glGetDBCount(oClientInfo, msGetTables(oClientInfo), msGetClause(oClientInfo, sParams))

        ' This is a ceiling division. For example, 45 records with a page size of 20 give (44 \
        ' 20) + 1 = 3 pages. With no records, the count stays at its default of 0.
        If lRecordCount > 0 Then lPageCount = (lRecordCount - 1) \ lPageSize + 1

        glGetRptPageCount = lPageCount

    End Function

    ''' <summary>
    ''' Like the report footer, this has no body and returns Nothing for every group.
    ''' </summary>
    Public Function goGetRptGroupFooter(oClientInfo As ClientInfo, sParams As String, vntGroupValue As Object) As clsRptFooter Implements IRptInterface.goGetRptGroupFooter

    End Function

#End Region

    Private Function msGetTables(oClientInfo As ClientInfo) As String

        Dim sTables As String

        ' The LEFT JOIN keeps batch items that have no matching batch row, with the ab columns
        ' NULL. The user filter in msGetClause compares ab.UserID, so it drops those rows whenever
        ' a user is chosen.
        sTables = "tdTransferAccountingBatchItems abi  LEFT JOIN tdTransferAccountingBatches ab" & _
            "                ON abi.BatchID=ab.BatchID  INNER JOIN tdTransferAccounting a" & _
            "                ON abi.TransferID=a.TransferID INNER JOIN tdTransferAccountingTypes t" & _
            "                ON a.ItemType=t.TypeID "

        msGetTables = sTables

    End Function

    Private Function msGetClause(oClientInfo As ClientInfo, sParams As String) As String
        Dim sClause As String
        Dim lBatchID As Integer
        Dim sDateFrom As String
        Dim sDateTo As String
        Dim dblTransferStatus As String
        Dim slUserID As String

        sClause = ""
        'Stapel
        lBatchID = glCInt(gsGetXMLText(sParams, "txtBatchID"))

        ' A specific batch narrows the query to that batch alone. The date, division and user
        ' filters are then skipped, and only the status filter below still applies.
        If lBatchID <> 0 Then
            sClause = "ab.BatchID=" & _
                lBatchID & " AND abi.BatchID=" & lBatchID
        Else
            sDateFrom = gsGetXMLText(sParams, "txtDateFrom")
            sDateTo = gsGetXMLText(sParams, "txtDateTo")

            ' Dates that gbDate rejects, including empty ones, are left out instead of producing a
            ' malformed condition.
            If gbDate(sDateFrom) Then
                sClause = gsClauseAnd(sClause, "abi.TransferDate>=" _
                    & gsDate2Sql(sDateFrom))
            End If
            If gbDate(sDateTo) Then
                sClause = gsClauseAnd(sClause, "abi.TransferDate<=" _
                    & gsDate2Sql(sDateTo))
            End If

            ' When the all-divisions box is unset, rows are limited to the division of the current
            ' client.
            If gsGetXMLText(sParams, "chkAllDivisions") = "" Then _
                sClause = gsClauseAnd(sClause, "a.DivisionNr=" _
                & oClientInfo.oClientProperties.lDivisionNr)

            slUserID = gsGetXMLText(sParams, "cboUserID")
            sClause = gsClauseAnd(sClause, "ab.UserID=" & gsStr2Sql(slUserID), slUserID <> "")
        End If

        dblTransferStatus = gsGetXMLText(sParams, "cboTransferStatus")

        ' Only status values 1 and 2 add a filter. Any other selection, including an empty one for
        ' which Val returns 0, shows every status.
        sClause = gsClauseAnd(sClause, "abi.TransferStatus=1", Val(dblTransferStatus) = 1)
        sClause = gsClauseAnd(sClause, "abi.TransferStatus=2", Val(dblTransferStatus) = 2)

        msGetClause = sClause

    End Function

End Class
