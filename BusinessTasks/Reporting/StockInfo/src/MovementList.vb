' Produces a paged stock movement report of booked stock session positions, grouped by session,
' through the IRptInterface members. The header, body and page count all read the same parameter
' XML. When chkShowDetails is "-1", the report gives one row per journal warehouse entry with its
' price; otherwise it gives one row per position, product, variant and unit, with the quantities
' summed. msGetClause builds the WHERE clause used by both grsGetRptBody and glGetRptPageCount,
' and those two run the same joins and GROUP BY so that the page count matches the body rows. The
' fetched page is then edited in memory to fill converted quantities and to blank group columns
' that repeat.
Imports dorrador.Sys
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.PublicEnums
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.Base
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter

''' <summary>
''' The interface members are private, so callers can reach them only through IRptInterface.
''' </summary>
Public Class MovementList : Implements wfIRptInterface.IRptInterface

    Private Function gsGetRptCaption(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As String Implements wfIRptInterface.IRptInterface.gsGetRptCaption

        ' The function name serves as a local holding the first translation, and that result is
        ' translated a second time before it is returned.
        gsGetRptCaption = Dictionary.gsTranslate(oClientInfo, "Lagerbewegungsprotokoll")
        Return Dictionary.gsTranslate(oClientInfo, gsGetRptCaption)
    End Function

    Private Function gsGetRptInfoString(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal nInfoString As wfEnumRptInfoStrings) As String Implements wfIRptInterface.IRptInterface.gsGetRptInfoString

        Dim sRetVal As String = ""
        Dim vntValues() As String
        Dim rs As Recordset

        ' Only the current-group info string is built; any other nInfoString returns an empty
        ' string.
        If nInfoString = wfEnumRptInfoStrings.wfRptInfoCurrentGroup Then
            ' RptGroupValue carries the SessionID that the body query exposes under that alias.
            ' Val turns a missing or non-numeric value into 0, which matches no session.
            rs = grsGetDBRecordset(oClientInfo, "SessionDesc,MovementDate,Username", "tdStockSessions", "SessionID=" & Val(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "")), "", "", wfEnumDataSources.wfDataLocalCached)
            If Not rs.EOF Then
                ' The three labels are translated in place, and indexes 0 to 2 match the session
                ' name, date and user appended below.
                vntValues = New String(2) {"Sitzungsname", "Erfassungsdatum", "Benutzer"}
                gbTranslateArray(oClientInfo, vntValues)
                sRetVal = vntValues(0) & ": " & rs("SessionDesc").sValue _
                        & "; " & vntValues(1) & ": " & rs("MovementDate").sValue _
                        & "; " & vntValues(2) & ": " & gsGetUserDesc(oClientInfo, rs("UserName").sValue)
            End If
            rs = Nothing

            ' The prefix is added even when no session row was found, so in that case the result
            ' is the prefix alone.
            sRetVal = "$EntityStockSessions$" & sRetVal
        End If

        Return sRetVal
    End Function

    Private Function goGetRptHeader(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As wfIRptInterface.clsRptHeader Implements wfIRptInterface.IRptInterface.goGetRptHeader

        Dim oHeader As New wfIRptInterface.clsRptHeader

        ' Widths are passed as strings, and the "*" width on the short description column gives it
        ' the space the fixed widths leave over.
        oHeader.gAddItem("50", "Bew.Art.", wfEnumAligns.wfAlignLeft, "", 0)
        oHeader.gAddItem("50", "Artikelnummer", wfEnumAligns.wfAlignLeft, "", 0)
        oHeader.gAddItem("*", "Kurzbezeichnung", wfEnumAligns.wfAlignLeft, "", 0)
        oHeader.gAddItem("60", "Variante", wfEnumAligns.wfAlignLeft, "", 0)
        oHeader.gAddItem("70", "Quelllager", wfEnumAligns.wfAlignLeft, "", 0)
        oHeader.gAddItem("70", "Ziellager", wfEnumAligns.wfAlignLeft, "", 0)
        oHeader.gAddItem("50", "Menge", wfEnumAligns.wfAlignRight, "", 0)
        oHeader.gAddItem("50", "ME", wfEnumAligns.wfAlignLeft, "", 0)
        ' The value column is added under the same chkShowDetails test that adds sjm.Price to the
        ' body query.
        If XmlFunctions.gsGetXMLText(sParams, "chkShowDetails", "") = "-1" Then
            oHeader.gAddItem("50", "Wert", wfEnumAligns.wfAlignRight, "", 0)
        End If
        oHeader.gbTranslateDescriptions(oClientInfo, "", "*")

        goGetRptHeader = oHeader
    End Function

    Private Function grsGetRptBody(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal lPage As Integer) As Recordset Implements wfIRptInterface.IRptInterface.grsGetRptBody

        Dim rs As Recordset
        Dim rsTemp As Recordset
        Dim cQuantity As Decimal
        Dim cCalcQuantity As Decimal
        Dim sCalcUnit As String = ""
        Dim sLastProduct As String = ""
        Dim lLastMovementPosID As Integer = 0
        Dim lPageSize As Integer
        Dim bShowDetails As Boolean
        Dim sSQL As String
        Dim sColumns As String
        Dim sWhere As String
        Dim sSelect As String
        Dim sWarehouseList As String = ""
        Dim sUnitType As String

        ' This is the same page size setting glGetRptPageCount divides by, so the two agree on
        ' page boundaries.
        lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReport)

        bShowDetails = XmlFunctions.gsGetXMLText(sParams, "chkShowDetails", "") = "-1"
        sUnitType = XmlFunctions.gsGetXMLText(sParams, "cboUnitType", "")

        If bShowDetails = True Then
            ' CalcQuantity and CalcUnit are placeholder columns filled in the loop below. The
            ' casts give them a money type and a 50-character string type to hold the computed
            ' values.
            sSelect = "sjw.QuantityAdded AS HIDDENQuantityAdded, sjw.QuantityRemoved AS HIDDENQuantityRemoved, sjw.Unit AS HIDDENUnit, CAST(0 AS MONEY) AS CalcQuantity, CAST('' AS NVARCHAR(50)) AS CalcUnit, sjm.Price "
        Else
            ' In summary mode the quantities are summed, so the position's rows with the same unit
            ' collapse into one row.
            sSelect = "SUM(sjw.QuantityAdded) AS HIDDENQuantityAdded, SUM(sjw.QuantityRemoved) AS HIDDENQuantityRemoved, sjw.Unit AS HIDDENUnit, CAST(0 AS MONEY) AS CalcQuantity, CAST('' AS NVARCHAR(50)) AS CalcUnit"
        End If
        ' Aliasing SessionID as RptGroupValue groups the report by session. gsGetRptInfoString
        ' reads this value back to describe the group.
        sSQL = "SELECT s.SessionID AS RptGroupValue" _
             & ", CAST(sp.PosID AS NVARCHAR(50)) AS EntityMovementProof" _
             & ", mt.MovementName" _
             & ", CAST(p.ProductID AS NVARCHAR(50)) AS EntityProducts" _
             & ", CAST(p.ProductNumber AS NVARCHAR(50)) AS ProductNumber" _
             & ", CAST(p.Matchcode AS NVARCHAR(50)) AS Matchcode" _
             & ", CAST(pv.VariantDesc AS NVARCHAR(50)) AS VariantDesc" _
             & ", ws.WarehouseDesc AS SourceWarehouse" _
             & ", wt.WarehouseDesc AS TargetWarehouse" _
             & ", p.BaseUnit AS HIDDENBaseUnit" _
             & ", p.StockUnit AS HIDDENStockUnit" _
             & ", " & sSelect _
             & " FROM tdStockSessions s " _
             & " INNER JOIN tdStockSessionPos sp ON s.SessionID = sp.SessionID " _
             & " INNER JOIN tdStockJournalMain sjm ON sp.PosID = sjm.PosID " _
             & " INNER JOIN tdStockJournalWarehouse sjw ON sjm.JournalMainID = sjw.JournalMainID " _
             & " LEFT OUTER JOIN tdProductVariants pv ON sjw.VariantID = pv.VariantID " _
             & " INNER JOIN tdStockMovementTypes mt ON sp.MovementType = mt.MovementID " _
             & " INNER JOIN tdProducts p ON sp.ProductID = p.ProductID " _
             & " LEFT OUTER JOIN tdWarehouses wt ON sp.TargetWarehouseID = wt.WarehouseID " _
             & " LEFT OUTER JOIN tdWarehouses ws ON sp.SourceWarehouseID = ws.WarehouseID"
        sWhere = msGetClause(oClientInfo, sParams)
        If bShowDetails = True Then
            ' Detail mode groups by each quantity pair and price as well, so distinct journal
            ' entries stay separate rows. Summary mode adds only the unit, which is what lets the
            ' SUMs aggregate.
            sColumns = "sjw.QuantityAdded, sjw.QuantityRemoved, sjw.Unit, sjm.Price"
        Else
            sColumns = "sjw.Unit"
        End If
        sSQL = sSQL & " WHERE " & sWhere
        sSQL = sSQL & " GROUP BY s.SessionID, sp.PosID, s.SessionDesc, mt.MovementName" _
                    & ", p.ProductID, p.ProductNumber, p.Matchcode, pv.VariantDesc, ws.WarehouseDesc" _
                    & ", wt.WarehouseDesc, p.BaseUnit, p.StockUnit, " & sColumns

        ' Only the requested page of the grouped result is fetched.
        rs = grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL)

        ' The loop writes into the copy, and the copy is what gets returned.
        rsTemp = grsCopyRecordset(rs)
        rs = Nothing

        Do While Not rsTemp.EOF

            ' Takes whichever quantity is non-zero. For example, added 0 and removed 5 gives 5,
            ' and added 3 and removed 0 gives 3. When both are non-zero, the added quantity wins.
            If rsTemp("HIDDENQuantityAdded").cValue = 0 Then
                cQuantity = rsTemp("HIDDENQuantityRemoved").cValue
            ElseIf rsTemp("HIDDENQuantityRemoved").cValue = 0 Then
                cQuantity = rsTemp("HIDDENQuantityAdded").cValue
            Else
                cQuantity = rsTemp("HIDDENQuantityAdded").cValue
            End If

            ' Preise umrechnen
            Select Case sUnitType
                ' With BME, the quantity is used unchanged and labelled with the product's base
                ' unit.
                Case "BME"
                    sCalcUnit = rsTemp("HIDDENBaseUnit").sValue
                    ' Preis wird immer auf Basiseinheit ermittelt, d.h. Faktor ist immer 1
                    cCalcQuantity = cQuantity
                ' With LME, the product's stock unit is the target unit, falling back to the row's
                ' own unit when the stock unit is null. cCalcQuantity is passed as the last
                ' argument, and whatever it holds afterwards is written to the row.
                Case "LME"
                    sCalcUnit = IIf(IsDBNull(rsTemp("HIDDENStockUnit").Value), rsTemp("HIDDENUnit").sValue, rsTemp("HIDDENStockUnit").sValue)
                    ProductUnits.ProductUnit.gbConvertToTargetUnit(oClientInfo, cQuantity, sCalcUnit, rsTemp("EntityProducts").lValue, cCalcQuantity)
            End Select

            ' A row with the same position and product as the one before gets its group columns
            ' blanked, so only the first row shows them. The tracking state starts empty on each
            ' call, so the first row of every page always shows them. For example, two rows for
            ' position 7 and product 12 with different units show the position only once.
            If rsTemp("EntityMovementProof").lValue = lLastMovementPosID And rsTemp("EntityProducts").sValue = sLastProduct Then

                ' The keys are taken before the fields are zeroed below; otherwise the next row
                ' would be compared against 0 and an empty string.
                lLastMovementPosID = rsTemp("EntityMovementProof").lValue
                sLastProduct = rsTemp("EntityProducts").sValue

                ' Gruppenwerte löschen, wenn Bewegungsbuchung nicht neu
                rsTemp("EntityMovementProof").Value = 0
                rsTemp("EntityProducts").Value = 0
                rsTemp("ProductNumber").Value = ""
                rsTemp("MovementName").Value = ""
                rsTemp("Matchcode").Value = ""
                ' sWarehouseList holds the previous row's variant description. The variant is
                ' blanked only when it repeats within the same position, so a different variant on
                ' that position stays visible.
                If rsTemp("VariantDesc").sValue = sWarehouseList Then
                    sWarehouseList = IIf(IsDBNull(rsTemp("VariantDesc").sValue), "", rsTemp("VariantDesc").sValue)
                    rsTemp("VariantDesc").Value = ""
                Else
                    sWarehouseList = IIf(IsDBNull(rsTemp("VariantDesc").sValue), "", rsTemp("VariantDesc").sValue)
                End If
            Else
                ' On a new position or product, the keys are remembered and all columns are left
                ' as fetched.
                lLastMovementPosID = rsTemp("EntityMovementProof").lValue
                sLastProduct = rsTemp("EntityProducts").sValue
                sWarehouseList = IIf(IsDBNull(rsTemp("VariantDesc").sValue), "", rsTemp("VariantDesc").sValue)
            End If

            ' When cboUnitType is neither BME nor LME, neither variable is assigned for this row.
            ' The values from the previous row are written instead, or 0 and an empty string on
            ' the first row.
            rsTemp("CalcQuantity").Value = cCalcQuantity
            rsTemp("CalcUnit").Value = sCalcUnit

            rsTemp.MoveNext()
        Loop

        Return rsTemp
    End Function

    Private Function goGetRptFooter(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByRef sRepeatParam As String) As wfIRptInterface.clsRptFooter Implements wfIRptInterface.IRptInterface.goGetRptFooter
        ' No report footer is produced.
        Return Nothing
    End Function

    Private Function goGetRptGroupFooter(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByVal vntGroupValue As Object) As wfIRptInterface.clsRptFooter Implements wfIRptInterface.IRptInterface.goGetRptGroupFooter
        ' No group footer is produced.
        Return Nothing
    End Function

    Private Function glGetRptPageCount(ByVal oClientInfo As ClientInfo, ByVal sParams As String, ByRef sInfoText As String) As Integer Implements wfIRptInterface.IRptInterface.glGetRptPageCount

        Dim sWhere As String
        Dim lPageSize As Integer
        Dim lCount As Integer
        Dim lPageCount As Integer

        sWhere = msGetClause(oClientInfo, sParams)

        ' Counts the rows of the grouped query wrapped as a derived table, so each counted row
        ' equals one body row. The joins, the GROUP BY and the chkShowDetails column switch must
        ' stay identical to grsGetRptBody.
        lCount = glGetDBCount(oClientInfo, "(SELECT s.SessionID FROM dbo.tdStockSessions s " _
                                              & " INNER JOIN dbo.tdStockSessionPos sp " _
                                              & " ON s.SessionID = sp.SessionID" _
                                              & " INNER JOIN dbo.tdStockJournalMain sjm ON sp.PosID = sjm.PosID" _
                                              & " INNER JOIN dbo.tdStockJournalWarehouse sjw " _
                                              & " ON sjm.JournalMainID = sjw.JournalMainID " _
                                              & " LEFT OUTER JOIN dbo.tdProductVariants pv " _
                                              & " ON sjw.VariantID = pv.VariantID " _
                                              & " INNER JOIN dbo.tdStockMovementTypes mt " _
                                              & " ON sp.MovementType = mt.MovementID " _
                                              & " INNER JOIN dbo.tdProducts p " _
                                              & " ON sp.ProductID = p.ProductID" _
                                              & " LEFT  OUTER JOIN dbo.tdWarehouses wt " _
                                              & " ON sp.TargetWarehouseID = wt.WarehouseID " _
                                              & " LEFT OUTER JOIN dbo.tdWarehouses ws" _
                                              & " ON sp.SourceWarehouseID = ws.WarehouseID WHERE " & sWhere _
                                              & " GROUP BY s.SessionID, sp.PosID, s.SessionDesc, mt.MovementName, p.ProductID, p.ProductNumber, p.Matchcode, pv.VariantDesc, ws.WarehouseDesc" _
                                              & ", wt.WarehouseDesc, p.BaseUnit, p.StockUnit, " & IIf(XmlFunctions.gsGetXMLText(sParams, "chkShowDetails", "") = "-1", "sjw.QuantityAdded, sjw.QuantityRemoved, sjw.Unit, sjm.Price", "sjw.Unit") & ") AS temp", "", "*", wfEnumDataSources.wfDataLocalCached)


        If lCount > 0 Then
            lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReport)
            ' Ceiling division: 101 rows at page size 50 gives (100 \ 50) + 1 = 3 pages. With no
            ' rows, lPageCount stays 0, and sInfoText is left untouched.
            lPageCount = ((lCount - 1) \ lPageSize) + 1
        End If

        Return lPageCount
    End Function

    ' Stringausdruck für where-Klausel
    Private Function msGetClause(ByVal oClientInfo As ClientInfo, ByVal sParams As String) As String

        Dim oXML As New XmlDocument
        Dim sClause As String
        Dim sClientClause As String

        Dim txtMovementDateTo As XmlNode
        Dim lDateTo As Date

        Dim sProductGroup As String
        Dim sRange As String
        Dim sLocationClause As String = ""
        Dim sWarehouseSource As String = ""
        Dim sWarehouseClause As String = ""
        Dim sWarehouseFrom As String = ""
        Dim sWarehouseTo As String = ""

        ' The parameters are loaded into a document so the end date can be edited before the
        ' clauses are built.
        oXML.loadXML(sParams)

        txtMovementDateTo = oXML.selectSingleNode("//*/txtMovementDateTo")
        If Not txtMovementDateTo Is Nothing Then
            ' The end date is moved forward one day so that the strict "<" comparison below still
            ' includes movements with a time of day on the chosen end date. For example, day 10
            ' becomes day 11.
            lDateTo = gdtCDate(txtMovementDateTo.text)
            lDateTo = DateAdd("d", 1, lDateTo)
            txtMovementDateTo.text = lDateTo
        End If

        ' Later calls read the rewritten XML containing the shifted date. sParams is ByVal, so the
        ' caller's string is unchanged.
        sParams = oXML.xml

        ' sp.PosState=1 -> Buchung
        sClause = "sp.PosState=1"

        sRange = "cboUser:s.Username='$1'"
        sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sRange, sParams))

        ' Division, wenn nicht auch aus andren Divisions
        If XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "") = "" Then
            ' The current division filter applies unless chkAllDivisions holds any non-empty
            ' value.
            sClause = DataTools.gsClauseAnd(sClause, "s.DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr)
        End If

        ' Session descriptions and product numbers are compared as strings, so the ranges follow
        ' text order rather than numeric order.
        sRange = "txtSessionFromExt:s.SessionDesc>='$1';txtSessionToExt:s.SessionDesc<='$1';" _
               & "txtMovementDateFrom:s.MovementDate>=$Date$;txtMovementDateTo:s.MovementDate<$Date$;"
        sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sRange, sParams))

        sRange = "txtProductFromExt:p.ProductNumber>='$1';txtProductToExt:p.ProductNumber<='$1'"
        sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sRange, sParams))

        sWarehouseTo = msEscapeSql(XmlFunctions.gsGetXMLText(sParams, "txtWarehouseToExt", ""))
        sWarehouseFrom = msEscapeSql(XmlFunctions.gsGetXMLText(sParams, "txtWarehouseFromExt", ""))
        ' The warehouse range applies only when a from-value is given, and a to-value on its own
        ' is ignored. A row passes if either its source or its target warehouse description lies
        ' in the range, and a missing warehouse never matches.
        If sWarehouseFrom <> "" Then
            sLocationClause = "(ws.WarehouseDesc IS NOT NULL AND (ws.WarehouseDesc >= '" & sWarehouseFrom & "'"
            sWarehouseSource = "(wt.WarehouseDesc IS NOT NULL AND (wt.WarehouseDesc >= '" & sWarehouseFrom & "'"
            If sWarehouseTo <> "" Then
                sLocationClause = sLocationClause & " AND ws.WarehouseDesc <= '" & sWarehouseTo & "'))"
                sWarehouseSource = sWarehouseSource & " AND wt.WarehouseDesc <= '" & sWarehouseTo & "'))"
            Else
                sLocationClause = sLocationClause & "))"
                sWarehouseSource = sWarehouseSource & "))"
            End If
            sWarehouseClause = "(" & sLocationClause & " OR " & sWarehouseSource & ")"
        End If
        ' The clause is appended with a plain AND; sClause is never empty at this point because it
        ' starts with the PosState term.
        sClause = sClause & IIf(sWarehouseClause <> "", " AND " & sWarehouseClause, "")

        ' Artikelgruppe mit oder ohne Untergruppen
        sProductGroup = msEscapeSql(XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", ""))
        If sProductGroup <> "" Then
            ' Subgroups are included only when chkSubProductGroups is exactly "-1".
            If XmlFunctions.gsGetXMLText(sParams, "chkSubProductGroups", "") <> "-1" Then
                sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroup='" & sProductGroup & "'")
            Else
                ' A LIKE prefix match on the group's tree value selects the group and every group
                ' whose tree starts with it. The tree value is escaped again before it is quoted.
                Dim sProductGroupTree As String = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName='" & sProductGroup & "'", "", wfEnumDataSources.wfDataLocalCached)
                If sProductGroupTree <> "" Then
                    sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE '" & msEscapeSql(sProductGroupTree) & "%')")
                Else
                    ' If no tree value is found, the filter falls back to an exact group match.
                    sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroup='" & sProductGroup & "'")
                End If
            End If
        End If

        ' Permissions
        sClientClause = Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "StockMovementTypes", "")
        ' The permission clause names the full table, so the name is replaced with the alias mt
        ' under which the body and count queries join it.
        sClientClause = Replace(sClientClause, "tdStockMovementTypes", "mt")
        sClause = DataTools.gsClauseAnd(sClause, sClientClause)
        Return sClause
    End Function

    ' Hochkommas für SQL-Zeichenketten verdoppeln
    Private Function msEscapeSql(ByVal sValue As String) As String
        ' Nothing is returned unchanged. Otherwise each single quote is doubled, so a'b becomes
        ' a''b, which keeps the value inside the quoted SQL literals.
        If sValue Is Nothing Then Return sValue
        Return sValue.Replace("'", "''")
    End Function

End Class
