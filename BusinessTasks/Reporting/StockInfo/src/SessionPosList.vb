' Builds a paged report of stock session positions that implements the report interface: a
' translated caption, a per-session footer line, column headers, the body rows and a page count.
' grsGetRptBody and glGetRptPageCount both take their filter from msGetClause and use the same
' joins and GROUP BY list, so the page count matches the rows the body returns. The body returns
' each session's SessionID as RptGroupValue, and gsGetRptInfoString later reads that value back
' from the params to describe the session. Most of the work happens after the query, when each
' fetched row is rewritten: quantity and unit conversion, blanking of repeated rows, warehouse
' columns, a status image and optional ident numbers.
Option Explicit On

Imports dorrador.BusinessTasks.Reporting.wfIRptInterface
Imports dorrador.BusinessTasks.Base.ProductUnits
Imports dorrador.Sys.Xml.XmlFunctions
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Main.Settings
Imports dorrador.Sys.Main.PublicEnums
Imports dorrador.Sys.Permissions.Editions
Imports dorrador.Sys.Permissions.EntityPermissions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.FileFunctions
Imports dorrador.Sys.Tools.DateTimeFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Data.PublicEnums

Public Class SessionPosList
    Implements wfIRptInterface.IRptInterface

    ''' <summary>
    ''' Returns the translated fixed caption and ignores sParams.
    ''' </summary>
    Function gsGetRptCaption(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) As String Implements wfIRptInterface.IRptInterface.gsGetRptCaption
        gsGetRptCaption = gsTranslate(oClientInfo, gsTranslate(oClientInfo, "Lagerbuchungsprotokoll"))

    End Function

    ''' <summary>
    ''' Only the Footer2 request produces text and every other kind returns an empty string; for
    ''' Footer2 the session is read by the SessionID that the body exposed as RptGroupValue.
    ''' </summary>
    Function gsGetRptInfoString(oClientInfo As Sys.Data.ClientInfo, sParams As String, nInfoString As PublicEnums.wfEnumRptInfoStrings) As String Implements IRptInterface.gsGetRptInfoString
        Dim rsInfo As Sys.Data.Recordset
        Dim sInfoText As String = ""
        Dim sCaptions() As String

        If nInfoString = PublicEnums.wfEnumRptInfoStrings.RPT_INFO_Footer2 Then
            rsInfo = grsGetDBRecordset(oClientInfo, "SessionDesc,MovementDate,Username", "tdStockSessions", "SessionID=" & glCInt(gsGetXMLText(sParams, "RptGroupValue")), , , Sys.Data.PublicEnums.wfEnumDataSources.WFDATA_WFXDATA)
            If Not rsInfo.EOF Then
                ' The captions are translated in place as one array, so the indices 0 to 2 below
                ' must keep the order written here.
                sCaptions = New String() {"Sitzungsname", "Bewegungsdatum", "Benutzer"}
                gbTranslateArray(oClientInfo, sCaptions)
                sInfoText = sCaptions(0) & ": " & rsInfo.Fields("SessionDesc").sValue & "; " & _
                            sCaptions(1) & ": " & rsInfo.Fields("MovementDate").sValue & "; " & _
                            sCaptions(2) & ": " & Sys.Main.User.gsGetUserDesc(oClientInfo, rsInfo.Fields("UserName").sValue)
            End If
            rsInfo = Nothing
            ' The marker prefix is added even when no session row was found, so in that case the
            ' result is the marker alone.
            sInfoText = "$EntityStockSessions$" & sInfoText
        End If

        gsGetRptInfoString = sInfoText
    End Function

    ''' <summary>
    ''' The columns appear in the same order as the visible, non-HIDDEN body fields from
    ''' MovementName to State, which gives eleven columns with the WWS4 edition and ten without it.
    ''' </summary>
    Function goGetRptHeader(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String) As wfIRptInterface.clsRptHeader Implements wfIRptInterface.IRptInterface.goGetRptHeader

        Dim oRptHeader As New clsRptHeader
        Dim blnWWS4 As Boolean

        blnWWS4 = gbCheckUserEditions(oClientInfo, "WWS4")
        oRptHeader.gAddItem("50", "Bew.Art.", PublicEnums.wfEnumAligns.wfAlignLeft)
        oRptHeader.gAddItem("50", "Bew.Dat.", PublicEnums.wfEnumAligns.wfAlignLeft)
        oRptHeader.gAddItem("50", "Artikelnummer", PublicEnums.wfEnumAligns.wfAlignLeft)
        oRptHeader.gAddItem("*", "Kurzbezeichnung", PublicEnums.wfEnumAligns.wfAlignLeft)
        ' The variant column exists only under the WWS4 check, matching the VariantDesc field that
        ' grsGetRptBody adds under the same check; both places must change together or the columns
        ' shift.
        If blnWWS4 Then oRptHeader.gAddItem("60", "Variante", PublicEnums.wfEnumAligns.wfAlignLeft)
        oRptHeader.gAddItem("70", "Quelllager", PublicEnums.wfEnumAligns.wfAlignLeft)
        oRptHeader.gAddItem("70", "Ziellager", PublicEnums.wfEnumAligns.wfAlignLeft)
        oRptHeader.gAddItem("50", "Menge", PublicEnums.wfEnumAligns.wfAlignRight)
        oRptHeader.gAddItem("50", "ME", PublicEnums.wfEnumAligns.wfAlignLeft)
        oRptHeader.gAddItem("50", "Wert", PublicEnums.wfEnumAligns.wfAlignRight)
        oRptHeader.gAddItem("25", "Stat.", PublicEnums.wfEnumAligns.wfAlignCenter)
        ' Translation runs once, after every item has been added.
        oRptHeader.gbTranslateDescriptions(oClientInfo)

        goGetRptHeader = oRptHeader

    End Function

    ''' <summary>
    ''' Fetches one page of grouped position rows, copies it, and then rewrites each copied row in
    ''' place for display before returning it.
    ''' </summary>
    Function grsGetRptBody(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal lPage As Integer) As Sys.Data.Recordset Implements wfIRptInterface.IRptInterface.grsGetRptBody
        Dim iPageSize As Integer
        Dim rsResult As Sys.Data.Recordset
        Dim sSQLFields As String
        Dim sSQLTables As String
        Dim sWhere As String
        Dim sOrder As String
        Dim sGroup As String
        Dim rsSource As Sys.Data.Recordset
        Dim sUnit As String = ""
        Dim lPosID As Integer
        Dim lLastPosID As Integer
        Dim sPosState As String = ""
        Dim sLastProduct As String = ""
        Dim sLastVariant As String = ""
        Dim iDetailIdents As Boolean
        Dim dblCalcQuantity As Decimal
        Dim dblTargetQuantity As Decimal
        Dim dblCalcPrice As Decimal
        Dim blnWWS4 As Boolean
        Dim sMovementDate As Date
        Dim dblPrice As Decimal
        Dim lVariantID As Integer
        Dim rsIdentNumbers As Sys.Data.Recordset
        Dim lLastIdentGroup As Integer
        Dim sIdents As Sys.Tools.FastString
        Dim sUnitType As String

        ' This is the same client page size that glGetRptPageCount divides by, so page numbers
        ' agree between the two methods.
        iPageSize = glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeClient)

        sUnitType = gsGetXMLText(sParams, "cboUnitType")
        ' When chkShowIdents is set, one extra query runs for each body row to collect its ident
        ' numbers.
        iDetailIdents = gbCBool(gsGetXMLText(sParams, "chkShowIdents"))
        blnWWS4 = gbCheckUserEditions(oClientInfo, "WWS4")

        ' SessionID is exposed as RptGroupValue so rows group per session and the footer info can
        ' look the session up again.
        sSQLFields = "s.SessionID AS RptGroupValue, "
        sSQLFields = sSQLFields & "sp.PosID AS EntityMovementProof, "
        sSQLFields = sSQLFields & "mt.MovementName, "
        sSQLFields = sSQLFields & "sp.MovementDate, "

        sSQLFields = sSQLFields & "p.ProductID AS EntityProducts, "
        ' The text casts let the loop later write empty strings into these columns for repeated
        ' rows.
        sSQLFields = sSQLFields & "CAST(p.ProductNumber AS NVARCHAR(50)) AS ProductNumber, "
        sSQLFields = sSQLFields & "CAST(p.Matchcode AS NVARCHAR(50)) AS Matchcode, "
        If blnWWS4 Then sSQLFields = sSQLFields & "CAST(pv.VariantDesc AS NVARCHAR(50)) AS VariantDesc, "
        sSQLFields = sSQLFields & "sjw.VariantID AS HIDDENVariantID, "
        sSQLFields = sSQLFields & "ws.WarehouseDesc AS SourceWarehouse, "
        sSQLFields = sSQLFields & "wt.WarehouseDesc AS TargetWarehouse, "
        sSQLFields = sSQLFields & "ws.WarehouseID AS HIDDENWarehouseID, "
        sSQLFields = sSQLFields & "sp.PosState AS HIDDENPosState, "

        sSQLFields = sSQLFields & "p.BaseUnit AS HIDDENBaseUnit, "
        sSQLFields = sSQLFields & "p.StockUnit AS HIDDENStockUnit, "
        ' These sums are taken over the GROUP BY below, so one row covers one position, product,
        ' variant and warehouse combination.
        sSQLFields = sSQLFields & "sum(sjw.QuantityAdded) AS HIDDENQuantityAdded, "
        sSQLFields = sSQLFields & "sum(sjw.QuantityRemoved) AS HIDDENQuantityRemoved, "
        sSQLFields = sSQLFields & "sjm.Unit AS HIDDENUnit, "
        sSQLFields = sSQLFields & "sum(sp.Quantity) AS CalcQuantity, "
        sSQLFields = sSQLFields & "sp.Unit AS CalcUnit, "
        ' Price comes back as text because the loop overwrites it with a number formatted to two
        ' decimals; the numeric value used for the calculation is HIDDENPrice.
        sSQLFields = sSQLFields & "CAST(sp.Price AS NVARCHAR(50)) AS Price ,"
        sSQLFields = sSQLFields & "sjm.Price AS HIDDENPrice ,"

        ' State starts as an empty text column that the loop fills with an image tag.
        sSQLFields = sSQLFields & "CAST('' AS NVARCHAR(255)) AS State, "
        sSQLFields = sSQLFields & "mt.AddPosition as HIDDENAddPosition,"
        sSQLFields = sSQLFields & "mt.RemovePosition as HIDDENRemovePosition,"
        sSQLFields = sSQLFields & "mt.Transferwarehouse as HIDDENTransferwarehouse,"
        sSQLFields = sSQLFields & "mt.TransferWarehouseDevice as HIDDENTransferWarehouseDevice,"
        ' The SPS and SPT descriptions are non-null only when the position has a source or target
        ' warehouse id above zero, because of the extra join conditions below.
        sSQLFields = sSQLFields & "wsps.WarehouseDesc as HIDDENWarehouseDescSPS,"
        sSQLFields = sSQLFields & "wspt.WarehouseDesc as HIDDENWarehouseDescSPT,"
        sSQLFields = sSQLFields & "wspd.WarehouseDesc as HIDDENWarehouseDescSPD"

        sSQLTables = "tdStockSessions s "
        sSQLTables = sSQLTables & " INNER JOIN tdStockSessionPos sp ON s.SessionID = sp.SessionID "
        sSQLTables = sSQLTables & " LEFT OUTER JOIN tdStockJournalMain sjm ON sp.PosID = sjm.PosID "
        sSQLTables = sSQLTables & " LEFT OUTER JOIN tdStockJournalWarehouse sjw ON sjm.JournalMainID = sjw.JournalMainID "
        sSQLTables = sSQLTables & " LEFT OUTER JOIN tdProductVariants pv ON sjw.VariantID = pv.VariantID "
        sSQLTables = sSQLTables & " INNER JOIN tdStockMovementTypes mt ON sp.MovementType = mt.MovementID "
        sSQLTables = sSQLTables & " LEFT JOIN tdProducts p ON sp.ProductID = p.ProductID "
        ' Both wt and ws join on sjw.WarehouseID, so they carry the same description, and the loop
        ' decides per row whether it shows as source, target or neither.
        sSQLTables = sSQLTables & " LEFT OUTER JOIN tdWarehouses wt ON sjw.WarehouseID = wt.WarehouseID "
        sSQLTables = sSQLTables & " LEFT OUTER JOIN tdWarehouses ws ON sjw.WarehouseID = ws.WarehouseID"
        sSQLTables = sSQLTables & " LEFT OUTER JOIN tdWarehouses wsps ON sjw.WarehouseID = wsps.WarehouseID and sp.SourceWarehouseID > 0"
        sSQLTables = sSQLTables & " LEFT OUTER JOIN tdWarehouses wspt ON sjw.WarehouseID = wspt.WarehouseID and sp.TargetWarehouseID > 0"
        ' wspd joins on the position's WarehouseDevice; when it is found, its description replaces
        ' the short-description column.
        sSQLTables = sSQLTables & " LEFT OUTER JOIN tdWarehouses wspd ON sp.WarehouseDevice = wspd.WarehouseID"

        ' The filter is shared with glGetRptPageCount.
        sWhere = msGetClause(oClientInfo, sParams)

        ' Every non-aggregated field is listed here, and the list must stay identical to the one
        ' in glGetRptPageCount, including the WWS4-only pv.VariantDesc, or the page count drifts
        ' from the rows.
        sGroup = "s.SessionID, sp.PosID,sp.MovementDate, mt.MovementName, p.ProductID, p.ProductNumber, p.Matchcode"
        If blnWWS4 Then sGroup = sGroup & ", pv.VariantDesc"
        sGroup = sGroup & ",sjw.VariantID"
        sGroup = sGroup & ", ws.WarehouseDesc, wt.WarehouseDesc,ws.WarehouseID, wt.WarehouseID, sp.PosState, p.BaseUnit, p.StockUnit"
        sGroup = sGroup & ", sjm.Unit,sp.Unit,sp.Price,sjm.Price,mt.AddPosition,mt.RemovePosition"
        sGroup = sGroup & ",mt.TransferWarehouse,mt.TransferWarehouseDevice,wsps.WarehouseDesc"
        sGroup = sGroup & ",wspt.WarehouseDesc,wspd.WarehouseDesc,s.MovementDate,sp.MovementDate"

        ' Option 1 sorts first by the ws description and option 2 by the wt description; any other
        ' value passes an empty order string.
        Select Case glCInt(gsGetXMLText(sParams, "cboOrder"))
            Case 0
                sOrder = "s.MovementDate, s.SessionID, sp.MovementDate, sp.PosID"
            Case 1
                sOrder = "ws.WarehouseDesc,s.MovementDate, s.SessionID, sp.MovementDate, sp.PosID"
            Case 2
                sOrder = "wt.WarehouseDesc,s.MovementDate, s.SessionID, sp.MovementDate, sp.PosID"
            Case Else
                sOrder = ""
        End Select

        rsResult = grsGetDBRecordsetPage(oClientInfo, lPage, iPageSize, sSQLFields, sSQLTables, sWhere, sGroup, sOrder, Sys.Data.PublicEnums.wfEnumDataSources.WFDATA_WFXDATA)

        ' The loop edits and returns this copy, not rsResult.
        rsSource = grsCopyRecordset(rsResult)

        Do While Not rsSource.EOF
            ' The id, price, date and variant are captured before the blanking step below clears
            ' some of these fields, so the ident query still sees the real values.
            lPosID = rsSource.Fields("EntityMovementProof").lValue

            dblPrice = rsSource.Fields("HIDDENPrice").cValue
            sMovementDate = rsSource.Fields("MovementDate").dtValue
            lVariantID = rsSource.Fields("HiddenVariantID").lValue
            ' A NULL sum means no journal warehouse row matched, so the position's own summed
            ' quantity is used; otherwise the added quantity is used when it is positive and the
            ' removed quantity otherwise, e.g. Added 0 and Removed 5 gives 5.
            If IsDBNull(rsSource.Fields("HIDDENQuantityAdded").Value) Then 'Sum ist immer vorhanden
                dblCalcQuantity = rsSource.Fields("CalcQuantity").cValue
            Else
                If rsSource.Fields("HIDDENQuantityAdded").cValue > 0 Then
                    dblCalcQuantity = rsSource.Fields("HIDDENQuantityAdded").cValue
                Else
                    dblCalcQuantity = rsSource.Fields("HIDDENQuantityRemoved").cValue
                End If
            End If

            ' BME keeps the quantity and price in the base unit. LME uses the stock unit, or the
            ' position unit when no stock unit is set, and the conversion calls write their
            ' results into their last arguments. With any other unit type these variables keep the
            ' previous row's values, and on the first row they are "" and 0.
            Select Case sUnitType
                Case "BME"
                    sUnit = rsSource.Fields("HIDDENBaseUnit").sValue
                    dblTargetQuantity = dblCalcQuantity
                    dblCalcPrice = rsSource.Fields("HIDDENPrice").cValue
                Case "LME"
                    sUnit = IIf(rsSource.Fields("HIDDENStockUnit").sValue = "", rsSource.Fields("CalcUnit").sValue, rsSource.Fields("HIDDENStockUnit").sValue)
                    ProductUnit.gbConvertToTargetUnit(oClientInfo, dblCalcQuantity, sUnit, rsSource.Fields("EntityProducts").lValue, dblTargetQuantity)
                    ProductUnit.gbConvertToBaseUnit(oClientInfo, rsSource.Fields("HIDDENPrice").cValue, sUnit, rsSource.Fields("EntityProducts").lValue, dblCalcPrice)
            End Select

            ' When a row repeats the previous row's position and product, for example several
            ' variants or warehouses for one PosID, its identifying columns are blanked so only
            ' the first row of the run shows them; lLastPosID and sLastProduct then stay
            ' unchanged.
            If rsSource.Fields("EntityMovementProof").lValue = lLastPosID And rsSource.Fields("EntityProducts").sValue = sLastProduct Then
                rsSource.Fields("EntityMovementProof").Value = 0
                rsSource.Fields("EntityProducts").Value = 0
                rsSource.Fields("ProductNumber").Value = ""
                rsSource.Fields("MovementName").Value = ""
                rsSource.Fields("Matchcode").Value = ""
                rsSource.Fields("MovementDate").Value = ""
                If blnWWS4 Then
                    ' The variant column is blanked only when it equals the previous row's
                    ' variant.
                    If rsSource.Fields("VariantDesc").sValue = sLastVariant Then
                        rsSource.Fields("VariantDesc").Value = ""
                    End If
                End If
            Else
                lLastPosID = rsSource.Fields("EntityMovementProof").lValue
                sLastProduct = rsSource.Fields("EntityProducts").sValue
            End If

            ' Values other than 0, 1 and 2 keep the previous row's state name; the same 0/1/2
            ' codes are used by the cboPosState filter in msGetClause.
            Select Case rsSource.Fields("HIDDENPosState").lValue
                Case 0
                    sPosState = "Saved"
                Case 1
                    sPosState = "Processed"
                Case 2
                    sPosState = "Error"
            End Select

            rsSource.Fields("State").Value = "<img SRC=""../../images/Stock/Position_" & sPosState & ".gif"">"
            rsSource.Fields("CalcQuantity").Value = dblTargetQuantity
            rsSource.Fields("CalcUnit").Value = sUnit
            If blnWWS4 Then
                ' sLastVariant is updated only after the comparison above has used it, and NULL is
                ' stored as "" so it compares against a blanked value.
                sLastVariant = IIf(IsDBNull(rsSource.Fields("VariantDesc").Value), "", rsSource.Fields("VariantDesc").sValue)
            End If
            rsSource.Fields("Price").Value = gsFormatNumber(dblCalcPrice, 2)
            ' The target column is cleared for movements that neither add nor transfer. For
            ' non-transfer adds, the SPT description replaces it when present. For a transfer, it
            ' is cleared on the journal row that added nothing: if 5 units move from A to B, the
            ' row removing 5 at A shows source A and no target, and the row adding 5 at B shows
            ' target B and no source.
            If rsSource.Fields("HIDDENAddPosition").lValue = 0 And rsSource.Fields("HIDDENTransferWarehouse").lValue = 0 _
                And rsSource.Fields("HIDDENTransferWarehouseDevice").lValue = 0 Then
                rsSource.Fields("TargetWarehouse").Value = ""
            Else
                If rsSource.Fields("HIDDENTransferWarehouse").lValue = 0 Then
                    If Not IsDBNull(rsSource.Fields("HIDDENWarehouseDescSPT").Value) Then
                        rsSource.Fields("TargetWarehouse").Value = rsSource.Fields("HIDDENWarehouseDescSPT").Value
                    End If
                Else
                    If rsSource.Fields("HIDDENQuantityAdded").cValue = 0 Then
                        rsSource.Fields("TargetWarehouse").Value = ""
                    End If
                End If
            End If

            ' This mirrors the target logic: it uses the remove flag, the SPS description and the
            ' removed quantity.
            If rsSource.Fields("HIDDENRemovePosition").lValue = 0 And rsSource.Fields("HIDDENTransferWarehouse").lValue = 0 _
                And rsSource.Fields("HIDDENTransferWarehouseDevice").lValue = 0 Then
                rsSource.Fields("SourceWarehouse").Value = ""
            Else
                If rsSource.Fields("HIDDENTransferWarehouse").lValue = 0 Then
                    If Not IsDBNull(rsSource.Fields("HIDDENWarehouseDescSPS").Value) Then
                        rsSource.Fields("SourceWarehouse").Value = rsSource.Fields("HIDDENWarehouseDescSPS").Value
                    End If
                Else
                    If rsSource.Fields("HIDDENQuantityRemoved").cValue = 0 Then
                        rsSource.Fields("SourceWarehouse").Value = ""
                    End If
                End If
            End If

            ' A non-empty device warehouse description replaces the short description, including
            ' on blanked repeated rows.
            If rsSource.Fields("HIDDENWarehouseDescSPD").sValue <> "" Then
                rsSource.Fields("Matchcode").Value = rsSource.Fields("HIDDENWarehouseDescSPD").sValue
            End If


            If iDetailIdents Then
                sIdents = New Sys.Tools.FastString
                ' This reuses sSQLTables, which is safe because the main query has already run.
                sSQLTables = "tdStockSessions s "
                sSQLTables = sSQLTables & " INNER JOIN tdStockSessionPos sp ON s.SessionID = sp.SessionID "
                sSQLTables = sSQLTables & " LEFT OUTER JOIN tdStockJournalMain sjm ON sp.PosID = sjm.PosID "
                sSQLTables = sSQLTables & " LEFT OUTER JOIN tdStockJournalWarehouse sjw ON sjm.JournalMainID = sjw.JournalMainID "
                sSQLTables = sSQLTables & " left join tdStockJournalSerialNumbers on tdStockJournalSerialNumbers.JournalWarehouseID = sjw.JournalWarehouseID"
                sSQLTables = sSQLTables & " left join tdSerialNumbers on tdSerialNumbers.IdentGroup = tdStockJournalSerialNumbers.IdentGroup  and tdSerialNumbers.ProductID = sjm.ProductID"

                ' Str writes the price with a period as the decimal separator whatever the
                ' culture, and the date passes through gsDateTime2Sql; the rows are ordered by
                ' DimensionID and then SerialNumber.
                rsIdentNumbers = grsGetDBRecordset(oClientInfo, "tdStockJournalSerialNumbers.IdentGroup ,SerialNumber", _
                                                   sSQLTables, "sjw.WarehouseID = " & rsSource.Item("HIDDENWarehouseID").lValue & " and sp.PosID=" & lPosID & _
                                                       " and sjm.Price=" & Str(dblPrice) & " and sjm.MovementDate=" & gsDateTime2Sql(sMovementDate) & _
                                                       " and sjw.VariantID=" & lVariantID, , "tdSerialNumbers.DimensionID,SerialNumber", _
                                                   Sys.Data.PublicEnums.wfEnumDataSources.WFDATA_WFXDATA)
                ' Rows with IdentGroup 0 are skipped. Consecutive serials in one group are joined
                ' with " - ", and a new group is preceded by "; " once text exists; for example
                ' group 7 with A and B, then group 9 with C, gives "A - B; C".
                Do While Not rsIdentNumbers.EOF
                    If rsIdentNumbers.Item("IdentGroup").lValue <> 0 Then
                        If rsIdentNumbers.Item("IdentGroup").lValue = lLastIdentGroup Then
                            sIdents.bAppend(" - ")
                        Else
                            If lLastIdentGroup <> 0 And sIdents.sString <> "" Then
                                sIdents.bAppend("; ")
                            End If
                            lLastIdentGroup = rsIdentNumbers.Item("IdentGroup").lValue
                        End If
                        sIdents.bAppend(rsIdentNumbers.Item("SerialNumber").sValue)
                    End If
                    rsIdentNumbers.MoveNext()
                Loop

                ' The ident text goes under the short description, after a line break when that
                ' column already has text.
                If sIdents.sString <> "" Then
                    If rsSource.Fields("Matchcode").sValue <> "" Then
                        rsSource.Fields("Matchcode").Value = rsSource.Fields("Matchcode").sValue & "<BR>"
                    End If
                    rsSource.Fields("Matchcode").Value = rsSource.Fields("Matchcode").sValue & sIdents.sString
                End If
            End If
            rsSource.MoveNext()
        Loop

        ' The rewritten copy is returned, with HIDDEN fields still present.
        grsGetRptBody = rsSource

    End Function

    ''' <summary>
    ''' No statements, so the function returns Nothing.
    ''' </summary>
    Function goGetRptFooter(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByRef sRepeatParam As String) As wfIRptInterface.clsRptFooter Implements wfIRptInterface.IRptInterface.goGetRptFooter
    End Function

    ''' <summary>
    ''' No statements, so the function returns Nothing.
    ''' </summary>
    Function goGetRptGroupFooter(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByVal vntGroupValue As Object) As wfIRptInterface.clsRptFooter Implements wfIRptInterface.IRptInterface.goGetRptGroupFooter
    End Function

    ''' <summary>
    ''' Counts the grouped rows with the same tables, filter and GROUP BY as the body and divides by
    ''' the page size, rounding up; for example 45 rows with a page size of 20 gives (44 \ 20) + 1 =
    ''' 3, and zero rows gives 0.
    ''' </summary>
    Function glGetRptPageCount(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sParams As String, ByRef sInfoText As String) As Integer Implements wfIRptInterface.IRptInterface.glGetRptPageCount
        Dim lPageCount As Integer
        Dim lEntityCount As Integer
        Dim iPageSize As Integer
        Dim sSQLTables As String
        Dim sSQLGroup As String
        Dim sWhere As String
        Dim blnWWS4 As Boolean

        blnWWS4 = gbCheckUserEditions(oClientInfo, "WWS4")

        sSQLTables = "tdStockSessions s "
        sSQLTables = sSQLTables & " INNER JOIN tdStockSessionPos sp ON s.SessionID = sp.SessionID "
        sSQLTables = sSQLTables & " LEFT OUTER JOIN tdStockJournalMain sjm ON sp.PosID = sjm.PosID "
        sSQLTables = sSQLTables & " LEFT OUTER JOIN tdStockJournalWarehouse sjw ON sjm.JournalMainID = sjw.JournalMainID "
        sSQLTables = sSQLTables & " LEFT OUTER JOIN tdProductVariants pv ON sjw.VariantID = pv.VariantID "
        sSQLTables = sSQLTables & " INNER JOIN tdStockMovementTypes mt ON sp.MovementType = mt.MovementID "
        sSQLTables = sSQLTables & " LEFT JOIN tdProducts p ON sp.ProductID = p.ProductID "
        sSQLTables = sSQLTables & " LEFT OUTER JOIN tdWarehouses wt ON sjw.WarehouseID = wt.WarehouseID "
        sSQLTables = sSQLTables & " LEFT OUTER JOIN tdWarehouses ws ON sjw.WarehouseID = ws.WarehouseID"
        sSQLTables = sSQLTables & " LEFT OUTER JOIN tdWarehouses wsps ON sjw.WarehouseID = wsps.WarehouseID and sp.SourceWarehouseID > 0"
        sSQLTables = sSQLTables & " LEFT OUTER JOIN tdWarehouses wspt ON sjw.WarehouseID = wspt.WarehouseID and sp.TargetWarehouseID > 0"
        sSQLTables = sSQLTables & " LEFT OUTER JOIN tdWarehouses wspd ON sp.WarehouseDevice = wspd.WarehouseID"

        sWhere = msGetClause(oClientInfo, sParams)

        sSQLGroup = "s.SessionID, sp.PosID,sp.MovementDate, mt.MovementName, p.ProductID, p.ProductNumber, p.Matchcode"
        If blnWWS4 Then sSQLGroup = sSQLGroup & ", pv.VariantDesc"
        sSQLGroup = sSQLGroup & ",sjw.VariantID"
        sSQLGroup = sSQLGroup & ", ws.WarehouseDesc, wt.WarehouseDesc,ws.WarehouseID, wt.WarehouseID, sp.PosState, p.BaseUnit, p.StockUnit"
        sSQLGroup = sSQLGroup & ", sjm.Unit,sp.Unit,sp.Price,sjm.Price,mt.AddPosition,mt.RemovePosition"
        sSQLGroup = sSQLGroup & ",mt.TransferWarehouse,mt.TransferWarehouseDevice,wsps.WarehouseDesc"
        sSQLGroup = sSQLGroup & ",wspt.WarehouseDesc,wspd.WarehouseDesc,s.MovementDate,sp.MovementDate"

        ' The WHERE keyword is added here because this count is built as raw SQL, whereas the body
        ' passes the clause to grsGetDBRecordsetPage separately.
        If sWhere <> "" Then sWhere = " WHERE " & sWhere

        ' The GROUP BY runs inside a subquery, so the outer count counts groups rather than joined
        ' rows.
        lEntityCount = glGetDBCount(oClientInfo, "(SELECT sp.PosID FROM " & sSQLTables & sWhere & " GROUP BY " & _
                                    sSQLGroup & ") as Stock", , , Sys.Data.PublicEnums.wfEnumDataSources.WFDATA_WFXDATA)

        If lEntityCount > 0 Then
            iPageSize = glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeClient)
            lPageCount = (lEntityCount - 1) \ iPageSize + 1
        End If

        glGetRptPageCount = lPageCount

    End Function

    ''' <summary>
    ''' Builds the AND-combined filter from the XML parameters; each gsClauseAnd call adds one
    ''' condition, and an empty part contributes nothing.
    ''' </summary>
    Private Function msGetClause(oClientInfo As Sys.Data.ClientInfo, sParams As String) As String

        Dim sClause As String = ""
        Dim sCurrClause As String
        Dim dtDate As Date
        Dim sMovement As String
        Dim sProductGroup As String
        Dim sProductGroupTree As String
        Dim sPermissionClause As String
        Dim objNode As Sys.Xml.XmlNode
        Dim objDOM As Sys.Xml.XmlDocument

        Dim sWarehouseTo As String
        Dim sWarehouseFrom As String
        Dim sWarehouseClause As String = ""
        Dim sMovementToKey As String
        Dim sMovementFromKey As String

        objDOM = New Sys.Xml.XmlDocument
        objDOM.loadXML(sParams)
        ' The To date is moved forward one day and compared with "<" below, so day D becomes D+1
        ' and every time on day D is still included.
        objNode = objDOM.selectSingleNode("//*/txtMovementDateTo")
        If Not objNode Is Nothing Then
            dtDate = gdtCDate(objNode.text)
            dtDate = DateAdd("d", 1, dtDate)
            objNode.text = dtDate
        End If
        ' The shifted XML replaces the local sParams so the date clause below sees the new value;
        ' parameters are ByVal by default, so the caller's string is unchanged.
        sParams = objDOM.xml

        ' Each template pairs a parameter name with a condition, where $1 takes that parameter's
        ' value.
        sCurrClause = "cboUser:s.Username='$1'"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sCurrClause, sParams))

        ' An empty chkAllDivisions limits sessions to the client's own division.
        If gsGetXMLText(sParams, "chkAllDivisions") = "" Then
            sClause = gsClauseAnd(sClause, "s.DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr)
        End If

        ' Any value other than these three adds no state filter.
        sMovement = gsGetXMLText(sParams, "cboPosState")
        If sMovement = "saved" Then
            sClause = gsClauseAnd(sClause, "sp.PosState=0")
        ElseIf sMovement = "processed" Then
            sClause = gsClauseAnd(sClause, "sp.PosState=1")
        ElseIf sMovement = "error" Then
            sClause = gsClauseAnd(sClause, "sp.PosState=2")
        End If

        sCurrClause = "cboMovementType:sp.MovementType=$1"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sCurrClause, sParams))

        ' The session description range is inclusive on both ends, the From date is inclusive and
        ' the shifted To date is exclusive.
        sCurrClause = "txtSessionFromExt:s.SessionDesc>='$1';" & _
                      "txtSessionToExt:s.SessionDesc<='$1';" & _
                      "txtMovementDateFrom:s.MovementDate>=$Date$;" & _
                      "txtMovementDateTo:s.MovementDate<$Date$;"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sCurrClause, sParams))

        sCurrClause = "txtProductFromExt:p.ProductNumber>='$1';" & _
                      "txtProductToExt:p.ProductNumber<='$1'"
        sClause = gsClauseAnd(sClause, gsBuildClauseFromXML(sCurrClause, sParams))

        ' Single quotes are doubled because these values are placed inside SQL string literals.
        sWarehouseTo = Replace(gsGetXMLText(sParams, "txtWarehouseToExt"), "'", "''")
        sWarehouseFrom = Replace(gsGetXMLText(sParams, "txtWarehouseFromExt"), "'", "''")

        ' The range is applied only when a From warehouse is given; a To value alone adds nothing.
        ' A row passes when either the ws or the wt description falls in the range.
        If sWarehouseFrom <> "" Then
            sMovementFromKey = "(ws.WarehouseDesc IS NOT NULL AND (ws.WarehouseDesc >= '" & sWarehouseFrom & "'"
            sMovementToKey = "(wt.WarehouseDesc IS NOT NULL AND (wt.WarehouseDesc >= '" & sWarehouseFrom & "'"
            If sWarehouseTo <> "" Then
                sMovementFromKey = sMovementFromKey & " AND ws.WarehouseDesc <= '" & sWarehouseTo & "'))"
                sMovementToKey = sMovementToKey & " AND wt.WarehouseDesc <= '" & sWarehouseTo & "'))"
            Else
                sMovementFromKey = sMovementFromKey & "))"
                sMovementToKey = sMovementToKey & "))"
            End If
            sWarehouseClause = "(" & sMovementFromKey & " OR " & sMovementToKey & ")"
        End If
        sClause = gsClauseAnd(sClause, sWarehouseClause)

        ' Only the exact group is used unless chkSubProductGroups is "-1", which matches every
        ' group whose tree path starts with the chosen group's path; when that group has no tree
        ' value, it falls back to the exact match.
        sProductGroup = Replace(gsGetXMLText(sParams, "cboProductGroup"), "'", "''")
        If sProductGroup <> "" Then
            If gsGetXMLText(sParams, "chkSubProductGroups") <> "-1" Then
                sClause = gsClauseAnd(sClause, "p.ProductGroup='" & sProductGroup & "'")
            Else
                sProductGroupTree = Replace(gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName='" & sProductGroup & "'", , Sys.Data.PublicEnums.wfEnumDataSources.WFDATA_WFXDATA), "'", "''")
                If sProductGroupTree <> "" Then
                    sClause = gsClauseAnd(sClause, "p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE '" & sProductGroupTree & "%')")
                Else
                    sClause = gsClauseAnd(sClause, "p.ProductGroup='" & sProductGroup & "'")
                End If
            End If
        End If

        ' The permission clause refers to the full table name, but the query aliases that table as
        ' mt, so the prefix is rewritten.
        sPermissionClause = gsGetEntityPermissionClause(oClientInfo, "StockMovementTypes", "")
        sPermissionClause = Replace(sPermissionClause, "tdStockMovementTypes.", "mt.")

        sClause = gsClauseAnd(sClause, sPermissionClause)

        msGetClause = sClause

    End Function

End Class
