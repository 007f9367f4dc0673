' Two independent jobs on sales contracts. NextCancelDates works as a server process: bGetItemList
' lists the IDs of active, uncanceled contracts separated by ';'. bProcessItem takes one such ID
' as sItemID, works out the contract's next cancellation date from its cancel rule, and stores it.
' Reorg builds a WHERE fragment over orders (s), positions (p) and products (a) from XML filter
' parameters. It also re-sets the product on chosen contract positions, saves their orders and
' logs each one under a new admin report.
Imports dorrador.Sys.Main.DataBaseConst

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.DataTypeEnums
Imports dorrador.Sys.Data.DataModuleEnums
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.RecordID

Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.User
Imports dorrador.Sys.Main.SystemModuleConst
Imports dorrador.Sys.Main.SalesConst
Imports dorrador.Sys.Main.ProductionConst
Imports dorrador.Sys.Main.ServerProcessEnums
Imports dorrador.Sys.Main.Products
Imports dorrador.Sys.Main.Users
Imports dorrador.Sys.Main.MemberMethods2

Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.BasicFunctions

Imports dorrador.BusinessTasks.Sales.Orders


    
''' <summary>
''' Server process whose only real work is in bGetItemList and bProcessItem; its other hooks hold no
''' state.
''' </summary>
Public Class NextCancelDates
    Implements IServerProcess


#Region " IServerProcess "

    ''' <summary>
    ''' Builds sItemList from the ContractID of every active, uncanceled contract, joined by ';'
    ''' with no leading or trailing separator, and leaves it empty when no contract matches.
    ''' </summary>
    Public Function bGetItemList(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByRef sItemList As String) As Boolean Implements Sys.Main.IServerProcess.bGetItemList
        Dim sPart As FastString = New FastString
        ' Set after the first ID so that ';' goes only between IDs, e.g. IDs 5 and 9 give "5;9".
        Dim bComma As Boolean = False

        Dim rs As FastRecordset = gfrsGetFastRecordset(oClientInfo, _
                                    "ContractID", _
                                    "tdSalesOrderContracts", _
                                    "Active=-1 AND IsCanceled=0", _
                                    , , _
                                    RecordsetTypeDB)
        While Not rs.EOF
            If bComma Then
                sPart.bAppend(";")
            Else
                bComma = True
            End If

            sPart.bAppend(rs(0).lValue)

            rs.MoveNext()
        End While
        rs.Close()

        sItemList = sPart.sString

        ' Always reports success, even for an empty list.
        Return True
    End Function

    ''' <summary>
    ''' Reads the contract and its cancel rule, derives dNextCancelDate and writes it to
    ''' NextCancelDate; returns True in every path, including skipped items.
    ''' </summary>
    Public Function bProcessItem(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal oParams As Sys.Tools.DynamicObject, ByVal sItemID As String) As Boolean Implements Sys.Main.IServerProcess.bProcessItem
        Dim rsContract As Recordset
        Dim rsCancel As Recordset

        Dim dBaseDate As Date
        Dim dRunDate As Date
        Dim dNextCancelDate As Date

        rsContract = grsGetDBRecordset(oClientInfo, _
                                    "CancelID,StartDate,EndDate", _
                                    "tdSalesOrderContracts", _
                                    "ContractID=" & glCInt(sItemID), _
                                    , , _
                                    RecordsetTypeDB)
        ' An unknown ContractID is skipped without an update, but still counts as processed.
        If rsContract.EOF Then
            rsContract.Close()
            Return True
        End If

        rsCancel = grsGetDBRecordset(oClientInfo, _
                                    "CancelType,CancelIntervalls,CancelRangeTyp", _
                                    "tdSalesOrderContractCancel", _
                                    "CancelID=" & rsContract("CancelID").lValue, _
                                    , , _
                                    RecordsetTypeDB)
        ' A contract whose CancelID has no rule row is skipped the same way.
        If rsCancel.EOF Then
            rsCancel.Close()
            rsContract.Close()
            Return True
        End If

        'Absagedatum berechnen
        'ab heute
        If rsCancel("CancelType").lValue = 0 Then
            ' CancelType 0 counts forward from today, e.g. range 2 (months) with interval 3 gives
            ' the date three months after today.
            dBaseDate = Date.Today
            ' A CancelRangeTyp outside 0 to 5 assigns nothing, so dNextCancelDate stays
            ' Date.MinValue and no update follows.
            Select Case rsCancel("CancelRangeTyp").lValue
                Case 0 'Tage
                    dNextCancelDate = dBaseDate.AddDays(rsCancel("CancelIntervalls").lValue)
                Case 1 'Wochen
                    dNextCancelDate = dBaseDate.AddDays(rsCancel("CancelIntervalls").lValue * 7)
                Case 2 'Monate
                    dNextCancelDate = dBaseDate.AddMonths(rsCancel("CancelIntervalls").lValue)
                Case 3 'Quartal
                    dNextCancelDate = dBaseDate.AddMonths(rsCancel("CancelIntervalls").lValue * 3)
                Case 4 'Halbjahre
                    dNextCancelDate = dBaseDate.AddMonths(rsCancel("CancelIntervalls").lValue * 6)
                Case 5 'Jahre
                    dNextCancelDate = dBaseDate.AddYears(rsCancel("CancelIntervalls").lValue)
            End Select
            'Enddatum
        ElseIf rsCancel("CancelType").lValue = 1 Then
            ' CancelType 1 counts back from the contract's end date by the interval.
            dBaseDate = rsContract("EndDate").dtValue
            ' Without a valid end date no date is computed, so the stored value is left as it is.
            If gbDate(dBaseDate) Then
                Select Case rsCancel("CancelRangeTyp").lValue
                    Case 0 'Tage
                        dNextCancelDate = dBaseDate.AddDays(-rsCancel("CancelIntervalls").lValue)
                    Case 1 'Wochen
                        dNextCancelDate = dBaseDate.AddDays(-rsCancel("CancelIntervalls").lValue * 7)
                    Case 2 'Monate
                        dNextCancelDate = dBaseDate.AddMonths(-rsCancel("CancelIntervalls").lValue)
                    Case 3 'Quartal
                        dNextCancelDate = dBaseDate.AddMonths(-rsCancel("CancelIntervalls").lValue * 3)
                    Case 4 'Halbjahre
                        dNextCancelDate = dBaseDate.AddMonths(-rsCancel("CancelIntervalls").lValue * 6)
                    Case 5 'Jahre
                        dNextCancelDate = dBaseDate.AddYears(-rsCancel("CancelIntervalls").lValue)
                End Select
                ' A result already in the past moves one year ahead, e.g. an end date two months
                ' away with a three-month rule first gives a date one month ago. The shift happens
                ' once, so a result more than a year back stays in the past.
                If dNextCancelDate <> Date.MinValue And dNextCancelDate < Date.Today Then
                    dNextCancelDate = dNextCancelDate.AddYears(1)
                End If
            End If
            'Jahresende
        ElseIf rsCancel("CancelType").lValue = 2 Then
            ' CancelType 2 counts back from 31 December of the current year, e.g. range 3
            ' (quarters) with interval 2 subtracts six months and AddMonths clamps the day, giving
            ' 30 June.
            dBaseDate = DateSerial(Year(Date.Today), 12, 31)
            Select Case rsCancel("CancelRangeTyp").lValue
                Case 0 'Tage
                    dNextCancelDate = dBaseDate.AddDays(-rsCancel("CancelIntervalls").lValue)
                Case 1 'Wochen
                    dNextCancelDate = dBaseDate.AddDays(-rsCancel("CancelIntervalls").lValue * 7)
                Case 2 'Monate
                    dNextCancelDate = dBaseDate.AddMonths(-rsCancel("CancelIntervalls").lValue)
                Case 3 'Quartal
                    dNextCancelDate = dBaseDate.AddMonths(-rsCancel("CancelIntervalls").lValue * 3)
                Case 4 'Halbjahre
                    dNextCancelDate = dBaseDate.AddMonths(-rsCancel("CancelIntervalls").lValue * 6)
                Case 5 'Jahre
                    dNextCancelDate = dBaseDate.AddYears(-rsCancel("CancelIntervalls").lValue)
            End Select
            ' Same one-year push as for end dates; in the example above, a run after 30 June
            ' yields 30 June of next year.
            If dNextCancelDate <> Date.MinValue And dNextCancelDate < Date.Today Then
                dNextCancelDate = dNextCancelDate.AddYears(1)
            End If
        End If

        ' Both recordsets are closed before the update so no read stays open during the write.
        rsCancel.Close()
        rsContract.Close()

        ' Date.MinValue marks that no rule branch applied: an unknown CancelType, an unknown range
        ' type or a missing end date. In that case the existing NextCancelDate is kept.
        If dNextCancelDate <> Date.MinValue Then
            glDBUpdate(oClientInfo, "tdSalesOrderContracts", _
                                    "NextCancelDate=" & gsDate2Sql(dNextCancelDate), _
                                    "ContractID=" & glCInt(sItemID))
        End If

        Return True
    End Function

    ''' <summary>
    ''' The open and close hooks here and below do no setup or cleanup and only report success.
    ''' </summary>
    Public Function bOpenServerProcess(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) As Boolean Implements Sys.Main.IServerProcess.bOpenServerProcess
        Return True
    End Function

    Public Function bCloseServerProcess(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal bCancel As Boolean) As Boolean Implements Sys.Main.IServerProcess.bCloseServerProcess
        Return True
    End Function

    Public Function bOpenBatch(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal oParams As Sys.Tools.DynamicObject) As Boolean Implements Sys.Main.IServerProcess.bOpenBatch
        Return True
    End Function

    Public Function bCloseBatch(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal oParams As Sys.Tools.DynamicObject) As Boolean Implements Sys.Main.IServerProcess.bCloseBatch
        Return True
    End Function

#End Region

End Class

''' <summary>
''' Shared helpers for reorganizing contract positions; they hold no state between calls.
''' </summary>
Public Class Reorg
    
    ''' <summary>
    ''' Returns a WHERE fragment that expects the aliases s for the order, p for the position and a
    ''' for the product, built from fixed conditions plus the filters set in sXmlParams.
    ''' </summary>
    Public Shared Function gsGetClause(ByVal oClientInfo As ClientInfo, ByVal sXmlParams As String) As String
        Dim sClauseB As String
        Dim sCode As String
        Dim sFilterDef As String

        ' Fixed base restriction on order type, position type, product type and the two order
        ' states, using the numeric codes as stored.
        gsGetClause = "s.OrderType=13 AND p.PosType=1 AND a.ProductType=7 AND (s.OrderState=1 OR s.OrderState=3)"

        ' Unless chkAllDivisions is exactly "-1", only the current user's division is included.
        If gsGetXMLText(sXmlParams, "chkAllDivisions") <> "-1" Then
            gsGetClause = gsGetClause & " AND s.DivisionNr = " & oClientInfo.oClientProperties.lDivisionNr
        End If

        ' Each entry pairs an XML field name with a condition template, separated by ':' and ended
        ' by ';'. gsBuildClauseFromXML expands the templates, and gsClauseAnd joins the result to
        ' the base clause.
        sFilterDef = _
            "txtCustomerFromExt:s.CustomerNumber>='$1';" & _
            "txtCustomerToExt:s.CustomerNumber<='$1';" & _
            "txtMatchcodeFrom:s.Matchcode>='$1';" & _
            "txtMatchcodeTo:s.Matchcode<='$1';" & _
            "txtProductFromExt:p.ProductNumber>='$1';" & _
            "txtProductToExt:p.ProductNumber<='$1';" & _
            "txtOrderFromExt:s.OrderNumber>='$1';" & _
            "txtOrderToExt:s.OrderNumber<='$1';" & _
            "txtBookingDateFrom:s.BookingDate>=$Date$;" & _
            "txtBookingDateTo:s.BookingDate<=$Date$;"

        gsGetClause = gsClauseAnd(gsGetClause, gsBuildClauseFromXML(sFilterDef, sXmlParams))

        'Kundengruppe
        sClauseB = gsGetXMLText(sXmlParams, "cboCustomerGroup", "")
        If sClauseB <> "" Then
            ' An empty subgroup checkbox means the customer group must match exactly.
            If gsGetXMLText(sXmlParams, "chkCustomerSubGroups", "") = "" Then
                gsGetClause = gsClauseAnd(gsGetClause, _
                    "s.CustomerGroup=" & gsStr2Sql(sClauseB))
            Else
                ' With subgroups, the group's tree code is looked up, and the LIKE code% subquery
                ' matches the group and every group whose tree code starts with it, e.g. code "01"
                ' also takes "0103".
                sCode = gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", _
                        "CustomerGroupName=" & gsStr2Sql(sClauseB))
                If sCode <> "" Then
                    gsGetClause = gsClauseAnd(gsGetClause, _
                        "s.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " & gsStr2Sql(sCode & "%") & ")")
                Else
                    ' If the group has no tree code, the filter falls back to an exact match.
                    gsGetClause = gsClauseAnd(gsGetClause, _
                        "s.CustomerGroup=" & gsStr2Sql(sClauseB))
                End If
            End If
        End If

        'Artikelgruppe
        sClauseB = gsGetXMLText(sXmlParams, "cboProductGroup", "")
        ' Product groups follow the same exact-or-subtree scheme as customer groups, on the a
        ' alias and tdProductGroups.
        If sClauseB <> "" Then
            If gsGetXMLText(sXmlParams, "chkProductSubGroups", "") = "" Then
                gsGetClause = gsClauseAnd(gsGetClause, _
                    "a.ProductGroup=" & gsStr2Sql(sClauseB))
            Else
                sCode = gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", _
                        "ProductGroupName=" & gsStr2Sql(sClauseB))
                If sCode <> "" Then
                    gsGetClause = gsClauseAnd(gsGetClause, _
                        "a.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " & gsStr2Sql(sCode & "%") & ")")
                Else
                    gsGetClause = gsClauseAnd(gsGetClause, _
                        "a.ProductGroup=" & gsStr2Sql(sClauseB))
                End If
            End If
        End If

    End Function


    ''' <summary>
    ''' Takes OrderPosIDs separated by ';', creates one admin report, re-sets the product on each
    ''' position found, saves its order and logs the position. Returns the new ReportID, or 0 when
    ''' sPosIDs is empty.
    ''' </summary>
    Public Shared Function glReorgCombinations(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sPosIDs As String) As Integer

        Dim sArray As String()

        Dim bOK As Boolean
        Dim lIndex As Integer
        Dim lReportID As Integer
        Dim lOrderID As Integer
        Dim lReportPosID As Integer

        Dim oSalesOrder As SalesOrder
        Dim oSalesOrderPos As SalesOrderPos
        Dim sActDate As String = ""
        Dim sActLen As String = ""
        Dim sInsert As String = ""
        Dim iActLen As Integer
        Dim lActNr As Integer
        Dim sReportDesc As String
        Dim sUserName As String
        Dim sFullUserName As String

        ' Only one leading ';' is removed; further empty entries are skipped in the loop.
        If Left(sPosIDs, 1) = ";" Then
            sPosIDs = Mid(sPosIDs, 2)
        End If

        ' An empty list creates no report, and the function returns its default of 0.
        If sPosIDs = "" Then
            Exit Function
        End If

        ' The ReportID is reserved before the loop so that every log row can point to it.
        lReportID = glGetNextRecordID(oClientInfo, "tdSalesOrderContractsAdminReport")

        sUserName = oClientInfo.oClientProperties.sCurrentUser
        ' The booking date as a string feeds both the run count and the report description.
        sActDate = CType(oClientInfo.oClientProperties.dtBookingDate, String)
        sFullUserName = gsGetUserDesc(oClientInfo)

        'Laufnummer des Reports zaehlen
        lActNr = glGetDBCount(oClientInfo, "tdSalesOrderContractsAdminReport", "UserName = " & gsStr2Sql(sUserName) & " AND CreationDate = " & gsDate2Sql(sActDate))
        ' Run number equals the count of this user's reports for the booking date plus one.
        lActNr = lActNr + 1
        sActLen = gsFormatNumber(lActNr, 0)
        iActLen = Len(sActLen)
        ' Left-pads to at least three digits: 7 becomes "007" and 42 becomes "042", while 1234
        ' stays unchanged.
        While iActLen <= 2
            sActLen = "0" & sActLen
            iActLen = iActLen + 1
        End While

        'Report anlegen
        sReportDesc = sFullUserName & " - " & sActDate & " - " & sActLen

        ' The header row is written before any position is handled, so it exists even if no
        ' position succeeds.
        sInsert = "INSERT INTO tdSalesOrderContractsAdminReport" & _
            "(ReportID,ReportDesc,UserName,CreationDate) " & _
            "VALUES( " & lReportID & "," & _
            gsStr2Sql(sReportDesc) & "," & _
            gsStr2Sql(sUserName) & ", " & _
            gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) & ")"

        glDBExecute(oClientInfo, sInsert)

        ' Entries that are empty, such as those from ";;" or a trailing ';', leave lOrderID at 0
        ' and are skipped.
        sArray = Split(sPosIDs, ";")

        For lIndex = 0 To UBound(sArray)
            ' A fresh order object and reset flags for each entry keep one position's state from
            ' leaking into the next.
            oSalesOrder = New SalesOrder
            bOK = False
            lOrderID = 0

            'OrderID und Pos ermitteln
            If sArray(lIndex) <> "" Then
                lOrderID = glGetDBValue(oClientInfo, "OrderID", _
                                    "tdSalesOrderPos", _
                                    "OrderPosID=" & glCInt(sArray(lIndex)), 0)
            End If

            If lOrderID <> 0 Then
                ' An order that fails to load leaves bOK False, so nothing is changed or logged
                ' for it.
                If oSalesOrder.gbLoad(oClientInfo, lOrderID, False) Then

                    'Position des Vertrags ermittlen
                    For Each oSalesOrderPos In oSalesOrder.Positions
                        ' Picks the loaded order's position with the requested OrderPosID; without
                        ' a match bOK stays False.
                        If oSalesOrderPos.oMember.lProp("OrderPosID", 0) = glCInt(sArray(lIndex)) Then
                            bOK = True
                            Exit For
                        End If
                    Next
                End If
            End If

            If bOK Then
                'Prov. Nr. loesen
                oSalesOrderPos.gClearCombinations()
                ' gbSetProduct is rerun on the same ProductID. Unit, UnitConversion, Quantity and
                ' BaseQuantity are parked in tmp properties and restored afterwards, so the
                ' position keeps its own values.
                oSalesOrderPos.oMember.Prop("tmpUnit") = oSalesOrderPos.oMember.sProp("Unit")
                oSalesOrderPos.oMember.Prop("tmpUnitConversion") = oSalesOrderPos.oMember.cProp("UnitConversion")
                oSalesOrderPos.oMember.Prop("tmpQuantity") = oSalesOrderPos.oMember.cProp("Quantity")
                oSalesOrderPos.oMember.Prop("tmpBaseQuantity") = oSalesOrderPos.oMember.cProp("BaseQuantity")
                SalesOrderPosMethods.gbSetProduct(oClientInfo, oSalesOrder, oSalesOrderPos, oSalesOrderPos.oMember.lProp("ProductID"), False)
                oSalesOrderPos.oMember.Prop("Unit") = oSalesOrderPos.oMember.sProp("tmpUnit")
                oSalesOrderPos.oMember.Prop("UnitConversion") = oSalesOrderPos.oMember.cProp("tmpUnitConversion")
                oSalesOrderPos.oMember.Prop("Quantity") = oSalesOrderPos.oMember.cProp("tmpQuantity")
                oSalesOrderPos.oMember.Prop("BaseQuantity") = oSalesOrderPos.oMember.cProp("tmpBaseQuantity")
                ' The whole order is saved, including the cleared combinations and the re-set
                ' product.
                SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oSalesOrder, True)
            End If

            ' Only positions that were actually reorganized get a log row under the report.
            If bOK Then
                'In Reorgprotokoll
                lReportPosID = glGetNextRecordID(oClientInfo, "tdSalesOrderContractsAdminReportPos")
                sInsert = "INSERT INTO tdSalesOrderContractsAdminReportPos" & _
                        "(ReportPosID,ReportID,OrderID,OrderPosID) " & _
                        "VALUES( " & lReportPosID & "," & _
                        lReportID & "," & _
                        oSalesOrder.oMember.lProp("OrderID", 0) & "," & _
                        oSalesOrderPos.oMember.lProp("OrderPosID", 0) & ")"

                glDBExecute(oClientInfo, sInsert)
            End If

        Next lIndex

        ' The ReportID is returned even when no position succeeded, because the header row already
        ' exists.
        glReorgCombinations = lReportID

    End Function

End Class
