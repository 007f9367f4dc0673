' Builds a serial-number tracing report that lists the stock journal movements of every serial
' number in the filtered product and serial ranges, with movement date, warehouse and a resolved
' reference description. grsGetRptBody and glGetRptPageCount join the same table expression and
' both take their WHERE text from msGetClause, so the page count fits the rows the body pages
' through. Each row carries a group value made of the product ID and the ident group joined by an
' underscore. gsGetRptInfoString splits that value again to look up the product number and serial
' number for the group heading.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports [dorrador].Sys.Main.Dictionary
Imports [dorrador].Sys.Main.Entities

Public Class StockSerialNumberTraceAll
    Implements [dorrador].BusinessTasks.Reporting.wfIRptInterface.IRptInterface

#Region "IRptInterface"

    Private Function gsGetRptCaption(ByVal oClientInfo As [dorrador].Sys.Data.ClientInfo, ByVal sParams As String) As String Implements [dorrador].BusinessTasks.Reporting.wfIRptInterface.IRptInterface.gsGetRptCaption
        Return gsTranslate(oClientInfo, gsTranslate(oClientInfo, "Seriennummernverfolgung"))
    End Function

    Private Function gsGetRptInfoString(ByVal oClientInfo As [dorrador].Sys.Data.ClientInfo, ByVal sParams As String, ByVal nInfoString As [dorrador].BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings) As String Implements [dorrador].BusinessTasks.Reporting.wfIRptInterface.IRptInterface.gsGetRptInfoString
        Dim myArr() As String
        Dim oRs As [dorrador].Sys.Data.Recordset
        Dim sWhere As String, sInfo As String
        sInfo = ""
        Select Case nInfoString
            Case [dorrador].BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.grRptGroupInfoText
                Dim sVal As String
                sVal = [dorrador].Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue")

                ' The group value is built in grsGetRptBody as ProductID & '_' & IdentGroup, so
                ' element 0 is the product ID and element 1 the ident group; for '17_A5' the
                ' lookup uses ProductID 17 and IdentGroup 'A5'.
                myArr = [dorrador].Sys.Tools.StringFunctions.Split(sVal, "_")

                ' Quotes in the ident group are doubled so it stays inside the SQL string literal,
                ' and the product ID goes through glCInt before it is placed in the condition.
                oRs = [dorrador].Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "p.ProductNumber, sn.SerialNumber", "tdSerialNumbers sn INNER JOIN tdProducts p ON sn.ProductID = p.ProductID", "(sn.IdentGroup='" & myArr(1).Replace("'", "''") & "') AND (p.ProductID=" & [dorrador].Sys.Tools.DataTypeFunctions.glCInt(myArr(0)) & ")")

                sInfo = gsTranslate(oClientInfo, "Artikelnummer") & ": " & oRs("ProductNumber").sValue & "; " & gsTranslate(oClientInfo, "Seriennummer") & ": " & oRs("SerialNumber").sValue


        End Select
        ' Any info kind other than the group info text leaves sInfo empty, so the caller gets an
        ' empty string.
        gsGetRptInfoString = sInfo
    End Function

    Private Function goGetRptHeader(ByVal oClientInfo As [dorrador].Sys.Data.ClientInfo, ByVal sParams As String) As [dorrador].BusinessTasks.Reporting.wfIRptInterface.clsRptHeader Implements [dorrador].BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptHeader
        Dim oHeader As [dorrador].BusinessTasks.Reporting.wfIRptInterface.clsRptHeader

        oHeader = New [dorrador].BusinessTasks.Reporting.wfIRptInterface.clsRptHeader
        ' Four columns are declared, in the same order as the body's movement name, movement date,
        ' warehouse description and reference columns.
        oHeader.gAddItem("20", "Bew.Art.")
        oHeader.gAddItem("140", "Datum")
        oHeader.gAddItem("90", "Lager")
        oHeader.gAddItem("*", "Verweis")

        oHeader.gbTranslateDescriptions(oClientInfo, , "*")

        goGetRptHeader = oHeader

    End Function

    Private Function grsGetRptBody(ByVal oClientInfo As [dorrador].Sys.Data.ClientInfo, ByVal sParams As String, ByVal lPage As Integer) As [dorrador].Sys.Data.Recordset Implements [dorrador].BusinessTasks.Reporting.wfIRptInterface.IRptInterface.grsGetRptBody
        Dim lPageSize As Integer
        Dim sClause As String, sTables As String
        Dim sFields As String, sOrder As String
        Dim oRs As [dorrador].Sys.Data.Recordset
        ' glGetRptPageCount reads the same PageSize1 setting; if the two used different sizes, the
        ' page count would not match the pages served.
        lPageSize = [dorrador].Sys.Main.Settings.glGetPageSize(oClientInfo, [dorrador].Sys.Main.PublicEnums.wfEnumPageSize.PageSize1)

        ' RptGroupValue gives one group per product and ident group. ReferenceInfo is selected
        ' twice: the aliased copy keeps the raw reference, while the plain column is rewritten in
        ' the loop below using ReferenceEntity, which is carried as HiddenEntityType.
        sFields = "Convert(nvarchar,p.ProductID) + '_' + Convert(nvarchar,sn.IdentGroup) AS RptGroupValue," & _
                    " ssp.PosID AS EntityMovementProof," & _
                    " smt.MovementName," & _
                    " sjm.MovementDate," & _
                    " w.WarehouseID AS EntityWarehouses," & _
                    " w.WarehouseDesc," & _
                    " ssp.ReferenceInfo AS Entity_hiddenEntityType," & _
                    " ssp.ReferenceInfo," & _
                    " ssp.ReferenceEntity AS HiddenEntityType," & _
                    " sjsn.JournalWarehouseID AS HiddenJW," & _
                    " ssn.StockWarehouseID AS HiddenSW"

        ' Serial numbers drive the rows. Journal serial entries, their warehouse journal and their
        ' main journal are nested left joins matched on ident group and on the journal's product,
        ' so a serial number without movements still yields one row with empty movement columns.
        ' The stock serial branch matches ident group, product and variant in the same way.
        ' Warehouse, session position and movement type hang off the journal rows, and the
        ' permission clause from msGetClause needs the smt alias.
        sTables = "tdSerialNumbers As sn" & _
            " inner join tdProducts as p on p.ProductID=sn.ProductID" & _
            " LEFT OUTER join tdStockJournalSerialNumbers as sjsn" & _
            "     left join tdStockJournalWarehouse as sjw" & _
            "         left Join tdStockJournalMain as sjm" & _
            "             on sjm.JournalMainID = sjw.JournalMainID" & _
            "         on sjsn.JournalWarehouseID = sjw.JournalWarehouseID" & _
            " on sn.IdentGroup=sjsn.IdentGroup" & _
            "     AND sjm.ProductID=p.ProductID" & _
            " LEFT OUTER JOIN tdStockSerialNumbers ssn" & _
            "     left join tdStockWarehouses as sw" & _
            "         left join tdStockMain as sm on sm.StockMainID = sw.StockMainID" & _
            "     on sw.StockWarehouseID = ssn.StockWarehouseID" & _
            " ON sn.IdentGroup = ssn.IdentGroup" & _
            "     and sm.ProductID=sn.ProductID" & _
            "     and sw.VariantID=sn.VariantID" & _
            " left join tdWarehouses as w on w.WarehouseID=sjw.WarehouseID" & _
            " left join tdStockSessionPos as ssp on ssp.PosID = sjm.PosID" & _
            " left JOIN tdStockMovementTypes as smt ON ssp.MovementType = smt.MovementID"


        sClause = msGetClause(oClientInfo, sParams)

        ' JournalMainID breaks ties between movements on the same date, so rows keep a fixed order
        ' from one page request to the next.
        sOrder = " RptGroupValue, sjm.MovementDate, sjm.JournalMainID"
        oRs = [dorrador].Sys.Data.DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, , sOrder)

        ' Each non-empty reference is replaced by the description gsGetEntityDesc returns for the
        ' row's entity type and reference value; empty references are left as they are.
        Do Until oRs.EOF
            If oRs("ReferenceInfo").sValue <> "" Then
                oRs("ReferenceInfo").Value = gsGetEntityDesc(oClientInfo, oRs("hiddenEntityType").sValue, oRs("ReferenceInfo").sValue, 4)
            End If
            oRs.MoveNext()
        Loop
        grsGetRptBody = oRs


    End Function

    ''' <summary>
    ''' The report has no footer and no group footers; both methods return Nothing.
    ''' </summary>
    Private Function goGetRptFooter(ByVal oClientInfo As [dorrador].Sys.Data.ClientInfo, ByVal sParams As String, ByRef sRepeatParam As String) As [dorrador].BusinessTasks.Reporting.wfIRptInterface.clsRptFooter Implements [dorrador].BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptFooter
        Return Nothing
    End Function

    Private Function goGetRptGroupFooter(ByVal oClientInfo As [dorrador].Sys.Data.ClientInfo, ByVal sParams As String, ByVal vntGroupValue As Object) As [dorrador].BusinessTasks.Reporting.wfIRptInterface.clsRptFooter Implements [dorrador].BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptGroupFooter
        Return Nothing
    End Function

    Private Function glGetRptPageCount(ByVal oClientInfo As [dorrador].Sys.Data.ClientInfo, ByVal sParams As String, ByRef sInfoText As String) As Integer Implements [dorrador].BusinessTasks.Reporting.wfIRptInterface.IRptInterface.glGetRptPageCount
        Dim lPages As Integer, lCount As Integer, lPageSize As Integer
        Dim sClause As String, sTables As String

        ' This table expression must stay identical to the one in grsGetRptBody, so that the
        ' counted rows are the rows the body pages through.
        sTables = "tdSerialNumbers As sn" & _
            " inner join tdProducts as p on p.ProductID=sn.ProductID" & _
            " LEFT OUTER join tdStockJournalSerialNumbers as sjsn" & _
            "     left join tdStockJournalWarehouse as sjw" & _
            "         left Join tdStockJournalMain as sjm" & _
            "             on sjm.JournalMainID = sjw.JournalMainID" & _
            "         on sjsn.JournalWarehouseID = sjw.JournalWarehouseID" & _
            " on sn.IdentGroup=sjsn.IdentGroup" & _
            "     AND sjm.ProductID=p.ProductID" & _
            " LEFT OUTER JOIN tdStockSerialNumbers ssn" & _
            "     left join tdStockWarehouses as sw" & _
            "         left join tdStockMain as sm on sm.StockMainID = sw.StockMainID" & _
            "     on sw.StockWarehouseID = ssn.StockWarehouseID" & _
            " ON sn.IdentGroup = ssn.IdentGroup" & _
            "     and sm.ProductID=sn.ProductID" & _
            "     and sw.VariantID=sn.VariantID" & _
            " left join tdWarehouses as w on w.WarehouseID=sjw.WarehouseID" & _
            " left join tdStockSessionPos as ssp on ssp.PosID = sjm.PosID" & _
            " left JOIN tdStockMovementTypes as smt ON ssp.MovementType = smt.MovementID"

        sClause = msGetClause(oClientInfo, sParams)

        lCount = [dorrador].Sys.Data.DataMethods.glGetDBCount(oClientInfo, sTables, sClause, , [dorrador].Sys.Data.PublicEnums.wfEnumDataSources.wfNoCache)
        If lCount > 0 Then
            lPageSize = [dorrador].Sys.Main.Settings.glGetPageSize(oClientInfo, [dorrador].Sys.Main.PublicEnums.wfEnumPageSize.PageSize1)
            ' With 45 matching rows and a page size of 20, (44 \ 20) + 1 gives 3 pages; with no
            ' rows, lPages keeps its default of 0.
            lPages = ((lCount - 1) \ lPageSize) + 1
        End If
        glGetRptPageCount = lPages
    End Function
#End Region


    ''' <summary>
    ''' Joins the parameter-driven range filters, an optional product-group filter and the user's
    ''' permission clause for movement types with gsClauseAnd, so each part narrows the result
    ''' further.
    ''' </summary>
    Private Function msGetClause(ByVal oClientInfo As [dorrador].Sys.Data.ClientInfo, ByVal sParams As String) As String
        Dim sClause As String
        Dim sWarehouse As String, sMainWarehouse As String
        Dim sFilter As String, sWWSClause As String
        Dim oRs As [dorrador].Sys.Data.Recordset
        Dim sProductGroupTree As String

        sClause = ""
        ' Each entry pairs a parameter name with a condition whose $1 takes that parameter's
        ' value; the product and serial bounds are inclusive string comparisons.
        sFilter = "txtProductFromExt:p.ProductNumber>='$1';txtProductToExt:p.ProductNumber<='$1';" & _
            "txtSerialFrom:sn.SerialNumber>='$1';txtSerialTo:sn.SerialNumber<='$1';"
        sClause = [dorrador].Sys.Data.DataTools.gsClauseAnd(sClause, [dorrador].Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sFilter, sParams))
        ' sWarehouse holds the cboProductGroup value, a product group name, and its quotes are
        ' doubled before it enters SQL.
        sWarehouse = [dorrador].Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "")
        If sWarehouse <> "" Then
            sWarehouse = sWarehouse.Replace("'", "''")
            ' An empty chkSubGroups value restricts the report to that single group; any other
            ' value widens it to the group's subtree.
            If [dorrador].Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSubGroups") = "" Then
                sClause = [dorrador].Sys.Data.DataTools.gsClauseAnd(sClause, "p.ProductGroup='" & sWarehouse & "'")
            Else
                ' Every group whose ProductGroupTree starts with the selected group's tree value
                ' is included, so a tree value 'T' also matches 'T1' and 'T12'. A group without a
                ' tree value falls back to the exact-name match.
                sProductGroupTree = [dorrador].Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName='" & sWarehouse & "'")
                If sProductGroupTree <> "" Then
                    sClause = [dorrador].Sys.Data.DataTools.gsClauseAnd(sClause, "p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE '" & sProductGroupTree.Replace("'", "''") & "%')")
                Else
                    sClause = [dorrador].Sys.Data.DataTools.gsClauseAnd(sClause, "p.ProductGroup='" & sWarehouse & "'")
                End If
            End If
        End If

        ' The permission clause is written against tdStockMovementTypes, so its prefix is
        ' rewritten to the smt alias used in the joins; without this it would name a table that is
        ' not in the FROM list.
        sWWSClause = [dorrador].Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "StockMovementTypes")
        sWWSClause = [dorrador].Sys.Tools.StringFunctions.Replace(sWWSClause, "tdStockMovementTypes.", "smt.", True)
        sClause = [dorrador].Sys.Data.DataTools.gsClauseAnd(sClause, sWWSClause)
        msGetClause = sClause


    End Function


End Class
