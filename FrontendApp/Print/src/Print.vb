' Turns per-cell print-form settings stored in tdPrintFormsMemberContent into HTML table-cell
' attributes and formatted text, and adds custom-report entries to a menu tree. The partial
' DataFunctions class reads cached cell settings and turns them into align, span, border and
' padding attributes. It formats dynamic-object properties by a numeric type code and works out
' the width of spanned cells by walking the rows above. MenuTree fills tree levels with report
' groups and permitted reports when its after-event fires. Print keeps report ID, form ID and
' print type in a dynamic object; gbNew must run before fsHTML, which hands these to
' DataFunctions.gfsGetOrderHTML.
Option Strict Off
Option Explicit On


Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.FrontendSystem.Aspdata

Imports dorrador.Sys.Xml


Partial Public Class DataFunctions

    ''' <summary>
    ''' Read by msAddNodeProp type 13: in Order mode text is translated into the order member's
    ''' language, otherwise into the client's current language.
    ''' </summary>
    Public glDataSourceMode As wfDesignModeEnum

    ''' <summary>
    ''' Three naming schemes share the same numbers (Report, wfReport and SQL are all 1), so a
    ''' compare cannot tell the aliases apart.
    ''' </summary>
    Public Enum wfDesignModeEnum
        Order = 0
        Report = 1
        DataView = 2
        Reminder = 3
        wfOrder = 0
        wfReport = 1
        wfDataview = 2
        wfReminder = 3
        SQL = 1
        UserDataView = 2
        Query = 3
    End Enum

    ''' <summary>
    ''' Passed on by the translation calls in msAddNodeProp and by mnGetColWidthForColSpan for
    ''' lookups and error logging, so it must be set before those run.
    ''' </summary>
    Private moClientInfo As ClientInfo

    Private Enum wfEnOderDataType
        Sales = 1
        Purchase = 2
    End Enum

    ''' <summary>
    ''' Supplies the "Language" property used by msAddNodeProp types 12 and 13.
    ''' </summary>
    Private oDynOrderMember As Sys.Tools.DynamicObject


    ''' <summary>
    ''' Builds the attribute text for one table cell from two cached values keyed by member, row and
    ''' column. Align holds "align;valign" codes and Params holds tagged settings. For example,
    ''' Align "2;1" with Colspan 2 in Params gives " Align='right' Valign='Top'  COLSPAN=2
    ''' ROWSPAN=1 ".
    ''' </summary>
    Public Shared Function gsGetActionAlign(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal nMemberId As Integer, ByVal nRow As Integer, ByVal nCol As Integer, ByVal nActionID As Integer) As String

        Dim sFilter As String
        Dim sResult As String
        Dim sParams As String
        Dim sAlign As String
        Dim sValign As String
        Dim sBorderAction As String = ""
        Dim sBorderColor As String
        Dim sIDTagValue As String
        Dim sBorder As String
        Dim sBorderStyle As String
        Dim nLBorder As Integer
        Dim sPadding As String
        Dim sTDPadding As String
        Dim sColspan As String
        Dim sRowspan As String

        sResult = ""
        Try
            sFilter = "MemberID=" & Sys.Tools.gsCStr(nMemberId) & " AND Row=" & Sys.Tools.gsCStr(nRow) & " AND Col=" & Sys.Tools.gsCStr(nCol)

            ' Both reads use the cache on database 2; sIDTagValue feeds every later step (spans,
            ' border, color, padding).
            sParams = gsGetDBValueCache(oClientInfo, "Align", "tdPrintFormsMemberContent", sFilter, "", PublicEnums.wfEnumDataSources.eDatabase2)
            sIDTagValue = gsGetDBValueCache(oClientInfo, "Params", "tdPrintFormsMemberContent", sFilter, "", PublicEnums.wfEnumDataSources.eDatabase2)
            If sParams <> "" Then

                'Parameter 1 =Align of formated Text (Center,Linksbündig,Rechtsbündig)
                'Parameter 2 =Valign
                Dim asTmp() As String
                ' Align needs at least two parts: with no ";" the asTmp(1) index throws, and the
                ' catch below logs the error and rethrows it.
                asTmp = Sys.Tools.Split(sParams, ";")

                ' Code 1 means left, 2 means right, and any other value, including 0, means
                ' centered.
                Select Case asTmp(0)
                    Case "1" 'Linksbuendig
                        sAlign = "Align='left'"
                    Case "2" 'Rechtsbuendig
                        sAlign = "Align='right'"
                    Case "0" 'Zentriert
                        sAlign = "Align='center'"
                    Case Else
                        sAlign = "Align='center'"
                End Select
                ' Code 1 means top, 2 means bottom, and anything else means middle.
                Select Case asTmp(1)
                    Case "1" 'oben
                        sValign = "Valign='Top'"
                    Case "2" 'unten
                        sValign = "Valign='Bottom'"
                    Case "0"
                        sValign = "Valign='middle'"
                    Case Else
                        sValign = "Valign='middle'"
                End Select

                sResult = " " & sAlign & " " & sValign & " "
            End If


            'colspan,rowspan
            sColspan = gsGetTagValue(sIDTagValue, "Colspan")
            ' COLSPAN and ROWSPAN are always emitted, defaulting to 1, even when there is no Align
            ' value.
            If sColspan = "" Then sColspan = "1"

            sResult = sResult & " COLSPAN=" & sColspan & " "

            sRowspan = gsGetTagValue(sIDTagValue, "RowSpan")
            If sRowspan = "" Then sRowspan = "1"

            sResult = sResult & " ROWSPAN=" & sRowspan & " "

            'border
            'Border=--> Muss in der Form einer Summe aus 1,2,4 und 8 vorliegen.
            ' 1 =Links,2=rechts,4=unten,8=oben
            sBorder = ""
            sBorderStyle = ""
            sBorderColor = "" 'Bordercolor muss als HexWert vorliegen.Z.B.: 0xFF00FF
            ' Border is either a word (links, rechts, unten, oben, alle) or a bitmask number; an
            ' empty value adds no border text at all.
            sBorder = gsGetTagValue(sIDTagValue, "Border")
            sBorderColor = gsGetTagValue(sIDTagValue, "BorderColor")

            If sBorder <> "" Then

                ' An unrecognised word leaves sBorderStyle empty, so only spaces are appended
                ' below.
                If Sys.Tools.IsNumeric(sBorder) = False Then

                    'Borderangaben als links,rechts....
                    Select Case sBorder

                        Case "links"
                            sBorderStyle = " Style=' BORDER-LEFT: black solid 1pt;'"
                        Case "rechts"
                            sBorderStyle = " Style=' BORDER-RIGHT: black solid 1pt;'"
                        Case "unten"
                            sBorderStyle = " Style=' BORDER-BOTTOM: black solid 1pt;'"
                        Case "oben"
                            sBorderStyle = " Style=' BORDER-TOP: black solid 1pt;' "
                        Case "alle"
                            sBorderStyle = " Style=' BORDER-LEFT: black solid 1pt;BORDER-RIGHT: black solid 1pt;BORDER-BOTTOM: black solid 1pt;BORDER-TOP: black solid 1pt;' "

                    End Select
                Else
                    'Borderangaben als Summe aus 1+2+4+8

                    nLBorder = sBorder

                    ' Each set bit adds one side. For example, Border 5 = 1+4 gives left and
                    ' bottom; 15 gives all four sides.
                    If sBorderColor = "" Then
                        sBorderStyle = " Style=' " & _
                            Sys.Tools.IIf((nLBorder And 1) <> 0, "BORDER-LEFT: black solid 1pt;", "") & _
                            Sys.Tools.IIf((nLBorder And 2) <> 0, "BORDER-RIGHT: black solid 1pt;", "") & _
                            Sys.Tools.IIf((nLBorder And 4) <> 0, "BORDER-BOTTOM: black solid 1pt;", "") & _
                            Sys.Tools.IIf((nLBorder And 8) <> 0, "BORDER-TOP: black solid 1pt;", "") & "'"

                    Else
                        ' When BorderColor is set, each chosen side also gets a matching per-side
                        ' color entry with that value.
                        sBorderStyle = " Style=' " & _
                            Sys.Tools.IIf((nLBorder And 1) <> 0, "BORDER-LEFT: black solid 1pt;border-left-color:" & sBorderColor & ";", "") & _
                            Sys.Tools.IIf((nLBorder And 2) <> 0, "BORDER-RIGHT: black solid 1pt;border-right-color:" & sBorderColor & ";", "") & _
                            Sys.Tools.IIf((nLBorder And 4) <> 0, "BORDER-BOTTOM: black solid 1pt;border-bottom-color:" & sBorderColor & ";", "") & _
                            Sys.Tools.IIf((nLBorder And 8) <> 0, "BORDER-TOP: black solid 1pt;border-top-color:" & sBorderColor & ";", "") & "'"
                    End If

                End If


                sResult = sResult & " " & sBorderStyle & " "
            End If

            sPadding = gsGetTagValue(sIDTagValue, "CellPadding")
            If sPadding <> "" Then
                ' Commas become dots so a decimal written like "0,5" turns into "PADDING:0.5cm".
                sTDPadding = " Style=' PADDING:" & Sys.Tools.Replace(sPadding, ",", ".", True) & "cm;'"
                sResult = sResult & " " & sTDPadding & " "
            End If

        Catch ex As Exception
            ' The error is logged with its message and then rethrown, so callers still see the
            ' failure.
            oClientInfo.LogSysEvent("Error in SysPrint.gsGetActionAlign:" & Sys.Tools.vbCrLf() & ex.Message)
            Throw ex
        End Try

        Return sResult
    End Function


    ''' <summary>
    ''' Returns "" when the property does not exist; otherwise formats it by nType, and any unlisted
    ''' code (0, 6 or above 13) falls through to HTML encoding.
    ''' </summary>
    Private Function msAddNodeProp(ByRef sNode As String, ByRef oObj As dorrador.Sys.Tools.DynamicObject, Optional ByRef nType As Integer = 0) As String

        Dim sResult As String
        sResult = ""
        If oObj.bPropExists(sNode) = False Then Return ""

        If nType = 1 Then  'String
            sResult = oObj.sProp(sNode)
            ' Type 1 never returns an empty string: a blank value becomes "0".
            If sResult = "" Then sResult = "0"
        ElseIf nType = 2 Then  'Currency
            sResult = Sys.Tools.gsFormatNumber(oObj.cProp(sNode), 2)
        ElseIf nType = 3 Then   'Date
            If Sys.Tools.gbDate(oObj.dtProp(sNode)) Then sResult = Sys.Tools.gsCStr(oObj.dtProp(sNode))
        ElseIf nType = 4 Then  'Nullfelder unterdrücken
            sResult = Sys.Tools.gsCStr(Sys.Tools.iif(oObj.cProp(sNode) = 0, "", Sys.Tools.gsFormatNumber(oObj.cProp(sNode), 2)))
        ElseIf nType = 5 Then   'Nulfelder Unterdrücken Für Nummern
            ' Type 5 hides values whose integer form is 0 and otherwise returns the raw string
            ' form.
            sResult = Sys.Tools.iif(Sys.Tools.glCInt(oObj.lProp(sNode)) = 0, "", oObj.sProp(sNode))

        ElseIf nType = 7 Then   'Zahlen
            sResult = Sys.Tools.gsCStr(Sys.Tools.Fix(oObj.cProp(sNode)))
        ElseIf nType = 8 Then   'Währungsangaben
            sResult = Sys.Tools.gsFormatNumber(oObj.cProp(sNode), 2)
            ' Type 8 keeps only the last two characters of the two-decimal form, e.g. 12.34 gives
            ' "34".
            sResult = Sys.Tools.Right(sResult, 2)
        ElseIf nType = 9 Then   'Angabe von Grössenmasszahl 
            sResult = Sys.Tools.Replace(oObj.sProp(sNode), ",", ".")
            ' Type 9 turns decimal commas into dots and drops apostrophes.
            sResult = Sys.Tools.Replace(sResult, "'", "")  'Fuss Angaben
        ElseIf nType = 10 Then   'double Value
            sResult = Sys.Tools.Format(oObj.cProp(sNode), "#,##0.00##")
        ElseIf nType = 11 Then   'double -no zero values
            ' Type 11 gives "" for zero, otherwise the same pattern as type 10, which shows two to
            ' four decimals with group separators.
            sResult = Sys.Tools.iif(oObj.cProp(sNode) = 0, "", Sys.Tools.Format(oObj.cProp(sNode), "#,##0.00##"))
        ElseIf nType = 12 Then   'extended string-Translation
            sResult = Sys.Main.Dictionary.gsTranslateUserLanguage(moClientInfo, oObj.sProp(sNode), oDynOrderMember.sProp("Language"))
        ElseIf nType = 13 Then  'Alternative- Translation
            ' Uses the shared glDataSourceMode: in Order mode the order member's language applies,
            ' otherwise the client's current language.
            If glDataSourceMode = wfDesignModeEnum.Order Then
                sResult = Sys.Main.Dictionary.gsTranslate(moClientInfo, oObj.sProp(sNode), oDynOrderMember.sProp("Language"))
            Else
                sResult = Sys.Main.Dictionary.gsTranslate(moClientInfo, oObj.sProp(sNode), moClientInfo.oClientProperties.sCurrentLanguage)

            End If

        Else
            sResult = msHTMLEncode(oObj.sProp(sNode))
        End If

        Return sResult

    End Function

    ''' <summary>
    ''' Wraps a value as &lt;sNode&gt;value&lt;/sNode&gt; followed by CRLF; an empty value, or type
    ''' 3 with an invalid date, yields "". Types 1 to 3 are inserted without XML encoding.
    ''' </summary>
    Private Function msAddNode(ByRef sNode As String, ByRef sValue As String, ByRef nType As Integer) As String

        Dim sResult As String
        Dim sTmp As String

        sResult = ""
        sTmp = ""
        If sValue = "" Then
            sResult = ""
        Else

            If nType = 1 Then  'String
                sTmp = sValue
            ElseIf nType = 2 Then  'Currency
                sTmp = Sys.Tools.gsFormatNumber(sValue, 2)
            ElseIf nType = 3 Then   'Date
                If Sys.Tools.gbDate(sValue) Then sTmp = sValue
            Else
                sTmp = Sys.Xml.gsXMLEncode(sValue)
            End If

            If sTmp <> "" Then sResult = "<" & sNode & ">" & sTmp & "</" & sNode & ">" & Sys.Tools.vbCrLf()
        End If

        Return sResult

    End Function


    ''' <summary>
    ''' A thin wrapper that passes False as the last argument of Sys.Tools.Replace, while other
    ''' calls in this code pass True.
    ''' </summary>
    Private Shared Function myReplace(ByVal sString As String, ByVal sFind As String, ByVal sReplace As String) As String
        Return Sys.Tools.Replace(sString, sFind, sReplace, False)
    End Function

    ''' <summary>
    ''' Falls back to BookingDate when OrderDate fails the gbDate check.
    ''' </summary>
    Public Function mdtGetOrderDate(ByVal oDynOrder As dorrador.Sys.Tools.DynamicObject) As Date
        Dim dtResult As Date
        dtResult = oDynOrder.dtProp("OrderDate")
        If Sys.Tools.gbDate(dtResult) = False Then dtResult = oDynOrder.dtProp("BookingDate")
        mdtGetOrderDate = dtResult
    End Function

    ''' <summary>
    ''' Works in two modes. If sStartWidth contains "+", it is a sum expression: "*" becomes the
    ''' cross width and the parts are added, e.g. "20+*" with cross width 30 gives 50. Otherwise it
    ''' adds the widths of the cells in the row above that sit over this cell's span.
    ''' </summary>
    Private Function mnGetColWidthForColSpan(ByVal nRow As Integer, ByVal nCol As Integer, ByVal sStartWidth As String, ByVal nColSpan As Integer, ByVal nMemberID As Integer) As Integer
        Dim nResult As Integer
        Dim nTmpCol As Integer
        Dim nTmpSpan As Integer
        Dim nTmp As Integer
        Dim oSql As Recordset
        Dim sContent As String
        Dim sTagValue As String
        Dim nTmpW As Integer

        If sStartWidth <> "" And (Sys.Tools.InStr(1, sStartWidth, "+") > 0) Then

            'Wenn * als Plazhalter für kleinste Breite in Spalte
            If Sys.Tools.InStr(1, sStartWidth, "*") > 0 Then
                'ColWidth als Platzhalter für kleinste colwidth verwenden
                nTmp = mnGetCrossWidth(nMemberID, nCol, nRow)
                ' A cross width of 100 or more leaves "*" in the expression as it stands.
                If nTmp < 100 Then sStartWidth = Sys.Tools.Replace(sStartWidth, "*", nTmp, True)
            End If
            mnGetColWidthForColSpan = Sys.Tools.glCInt(ToolFunctions.mdGetSpanSumValue(sStartWidth))
        Else


            ' Row 1 and below have no row above, so a fixed width of 40 is used.
            If nRow <= 1 Then Return 40

            nResult = 0
            nTmpCol = nCol
            'Brauchtes Colwidth setzen
            nTmpSpan = 0
            Try
                ' Reads the earlier cells of the same row, whose spans shift where this cell lands
                ' in the row above.
                oSql = grsGetDBRecordsetCache(moClientInfo, "Params", "tdPrintFormsMemberContent", " ROW= " & nRow & " AND COL < " & nCol & " AND MemberID=" & nMemberID, "", "", PublicEnums.wfEnumDataSources.eDatabase2)


                While (oSql.EOF = False)
                    sContent = oSql.Item(0).sValue

                    sTagValue = gsGetTagValue(sContent, "ColSpan")
                    ' Each earlier cell in this row adds its ColSpan, less one when set:
                    ' ColSpan 3 adds 2, ColSpan 1 adds 0. The total shifts the column looked
                    ' up in the row above.
                    nTmpSpan = nTmpSpan + Sys.Tools.glCInt(sTagValue) - Sys.Tools.iif(Sys.Tools.glCInt(sTagValue) > 0, 1, 0)
                    oSql.MoveNext()

                End While

                'Nachschauen ob vorhergehende Zelle auch ein Colspan enthält
                oSql.Close()
            Catch ex As Exception
                ' A failed read is logged and swallowed, and whatever nTmpSpan has added up so far
                ' is still used.
                moClientInfo.LogSysEvent("mnGetColWidthForColSpan:" & ex.Message)
            End Try
            ' Walks the columns nCol to nCol+nColSpan-1, each shifted by nTmpSpan, in the row
            ' above.
            While (nTmpCol < nCol + nColSpan)
                oSql = grsGetDBRecordsetCache(moClientInfo, "Params", "tdPrintFormsMemberContent", " ROW= " & Sys.Tools.gsCStr(nRow - 1) & " AND COL = " & nTmpCol + nTmpSpan & " AND MemberID=" & nMemberID, "", "", PublicEnums.wfEnumDataSources.eDatabase2)

                ' With no cell at that spot, it moves up one row and tries the same column again.
                ' nRow stays lowered for the rest of the loop, and at row 1 it returns 40.
                If oSql.EOF Then
                    If nRow > 1 Then
                        nRow = nRow - 1
                    Else
                        oSql.Close()
                        Return 40 'Ein Vorgabewert wenn keine Zelle über dieser ist.
                    End If
                Else
                    sContent = oSql.Item(0).sValue

                    sTagValue = gsGetTagValue(sContent, "ColSpan")
                    ' The width is passed as a plain number, so the recursive call takes the
                    ' row-walking branch, not the sum-expression branch.
                    nTmpW = Sys.Tools.glCInt(Sys.Tools.Replace(gsGetTagValue(sContent, "ColWidth"), "*", mnGetCrossWidth(nMemberID, nCol, nRow - 1)))
                    ' A spanning cell above is measured by recursing one row higher; the column
                    ' then jumps by its span, e.g. ColSpan 2 advances nTmpCol by 2.
                    If sTagValue <> "" And sTagValue <> "1" Then
                        'In der Firsten Zeile einen verordneten Wert nehmen.
                        nResult = nResult + mnGetColWidthForColSpan(nRow - 1, nTmpCol, nTmpW, Sys.Tools.glCInt(sTagValue), nMemberID)
                        nTmpCol = nTmpCol + Sys.Tools.glCInt(sTagValue)
                    Else
                        ' A single cell adds its own ColWidth, with "*" replaced by the cross
                        ' width, and the walk moves one column on.
                        nResult = nResult + Sys.Tools.glCInt(Sys.Tools.Replace(gsGetTagValue(sContent, "ColWidth"), "*", mnGetCrossWidth(nMemberID, nCol, nRow - 1)))
                        nTmpCol = nTmpCol + 1
                    End If
                End If
                oSql.Close()
            End While
            Return nResult
        End If
    End Function


End Class


''' <summary>
''' Handles system events; only OnAfter does anything and the other two handlers are empty.
''' </summary>
Public Class MenuTree
    Implements dorrador.Sys.Main.ISysEvents2

    Private Sub OnInfo(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef sMsg As String) Implements ISysEvents2.OnInfo
        'No Code

    End Sub

    Private Sub OnBefore(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bCancel As Boolean, ByRef sMsg As String) Implements ISysEvents2.OnBefore
        'No Code

    End Sub


    ''' <summary>
    ''' oParam must be a DynamicObject carrying ParentNodeID and a Nodes collection. ParentNodeID
    ''' picks the level to build: "" for the root, "MIS_CustomReports" for groups plus ungrouped
    ''' reports, and "MIS_CustomReportGroup_&lt;id&gt;" for one group. Each node ID it creates
    ''' becomes ParentNodeID when that node is expanded.
    ''' </summary>
    Private Sub OnAfter(ByVal oClientInfo As ClientInfo, ByVal sPublisher As String, ByVal sEventName As String, ByVal sParams As String, ByVal oParam As Object, ByRef bError As Boolean, ByRef sMsg As String) Implements ISysEvents2.OnAfter
        'CustomReports
        Try
            Dim oDynArg As Sys.Tools.DynamicObject
            Dim sParentNodeID As String
            Dim sParentNodeData As String, sReportUserData As String, nCustomReportsEntityID As Integer
            Dim sSql As String, oNodeSql As Sys.Data.Recordset
            Dim oNodes As Sys.Tools.Collection
            Dim sUrlParams As String, oTree As FrontendSystem.AspTools.AspTreeViewNode

            oDynArg = oParam
            sParentNodeID = oDynArg.sProp("ParentNodeID")
            sParentNodeData = oDynArg.sProp("ParentNodeData")
            sReportUserData = oDynArg.sProp("UserData")
            oNodes = oDynArg.vntProp("Nodes")
            ' The CustomReports entity ID is looked up for the item permission checks, with 0 as
            ' the default.
            nCustomReportsEntityID = glGetDBValue(oClientInfo, "EntityID", "tsEntities", "EntityName='CustomReports'", 0, PublicEnums.wfEnumDataSources.eDatabase1)

            If sParentNodeID = "" Then
                '=====================================================
                ' Check if there are Reports which are NOT in Groups
                '=====================================================

                'Root Level. Create Group Node
                sSql = "SELECT * FROM tdCustomReports WHERE CreateMenu=-1 ORDER BY ReportDesc"
                ' Reports without show permission are deleted from the recordset, so RecordCount
                ' counts only visible ones. The loop advances only on kept rows, so it depends on
                ' Delete leaving the cursor on the next row.
                oNodeSql = grsGetDBRecordsetDirect(oClientInfo, sSql)
                While Not oNodeSql.EOF
                    If Sys.Permissions.ItemApprovals.gbCheckItemPermission(oClientInfo, nCustomReportsEntityID, oNodeSql("ReportID").lValue, dorrador.Sys.Permissions.Permissions.wfEnumPermissions.eShow, "", 0) Then
                        oNodeSql.MoveNext()
                    Else
                        oNodeSql.Delete()
                    End If
                End While
                ' The root node appears only when at least one permitted menu report exists,
                ' grouped or not.
                If oNodeSql.RecordCount > 0 Then
                    oTree = New FrontendSystem.AspTools.AspTreeViewNode("MIS_CustomReports", Dictionary.gsTranslate(oClientInfo, "Eigene Berichte"), True, False)
                    oNodes.Add(oTree, "", -1, -1)
                End If
                oNodeSql.Close()
            End If

            If sParentNodeID = "MIS_CustomReports" Then
                ' Groups are listed when they hold any menu report, without checking permissions,
                ' so an expanded group can turn out empty.
                sSql = "SELECT * FROM tdCustomReportGroups as t1 WHERE Exists( SELECT * FROM tdCustomReports WHERE CustomReportGroup=t1.CustomReportGroupID  AND CreateMenu=-1 ) ORDER BY CustomReportGroupDesc"
                oNodeSql = grsGetDBRecordsetDirect(oClientInfo, sSql)
                While Not oNodeSql.EOF
                    oTree = New FrontendSystem.AspTools.AspTreeViewNode("MIS_CustomReportGroup_" & oNodeSql("CustomReportGroupID").sValue, oNodeSql("CustomReportGroupDesc").sValue, True, False)
                    oNodes.Add(oTree, "", -1, -1)
                    oNodeSql.MoveNext()
                End While
                oNodeSql.Close()
            End If


            If sParentNodeID = "MIS_CustomReports" Then
                ' Ungrouped means the report's group value matches no existing group row.
                sSql = "SELECT * FROM tdCustomReports as t1 WHERE NOT Exists( SELECT * FROM tdCustomReportGroups WHERE CustomReportGroupID=t1.CustomReportGroup)  AND CreateMenu=-1  ORDER BY ReportDesc"
                oNodeSql = grsGetDBRecordsetDirect(oClientInfo, sSql)
                While Not oNodeSql.EOF
                    If Sys.Permissions.ItemApprovals.gbCheckItemPermission(oClientInfo, nCustomReportsEntityID, oNodeSql("ReportID").lValue, dorrador.Sys.Permissions.Permissions.wfEnumPermissions.eShow, "", 0) Then
                        oTree = New FrontendSystem.AspTools.AspTreeViewNode("MIS_CustomReport_" & oNodeSql("ReportID").sValue, oNodeSql("ReportDesc").sValue, False, False)
                        sUrlParams = "System/CustomReporting/reportprintchoice.aspx?ReportID=" & oNodeSql("ReportID").sValue
                        ' sData packs the page URL, a per-report key and "0", separated by "$;$".
                        oTree.sData = sUrlParams & "$;$CustomReportPrintChoice_" & oNodeSql("ReportID").sValue & "$;$0"
                        oTree.sImage = oClientInfo.sWebPageRoot & "/images/tasks/task_main_1.gif"
                        oNodes.Add(oTree, "", -1, -1)
                    End If
                    oNodeSql.MoveNext()
                End While
                oNodeSql.Close()
            End If

            ' 22 is the length of "MIS_CustomReportGroup_"; the third "_" part of the ID is the
            ' group number.
            If Sys.Tools.Left(sParentNodeID, 22) = "MIS_CustomReportGroup_" Then
                sSql = "SELECT * FROM tdCustomReports WHERE CreateMenu=-1  AND CustomReportGroup=" & Sys.Tools.glCInt(Sys.Tools.Split(sParentNodeID, "_")(2)) & " ORDER BY ReportDesc "
                oNodeSql = grsGetDBRecordsetDirect(oClientInfo, sSql)
                While Not oNodeSql.EOF
                    If Sys.Permissions.ItemApprovals.gbCheckItemPermission(oClientInfo, nCustomReportsEntityID, oNodeSql("ReportID").lValue, dorrador.Sys.Permissions.Permissions.wfEnumPermissions.eShow, "", 0) Then
                        oNodeSql.MoveNext()
                    Else
                        oNodeSql.Delete()
                    End If
                End While
                ' The permission pass leaves the cursor at the end, so it is rewound before the
                ' nodes are built.
                If oNodeSql.RecordCount > 0 Then oNodeSql.MoveFirst()

                While Not oNodeSql.EOF
                    oTree = New FrontendSystem.AspTools.AspTreeViewNode("MIS_CustomReport_" & oNodeSql("ReportID").sValue, oNodeSql("ReportDesc").sValue, False, False)
                    sUrlParams = "System/CustomReporting/reportprintchoice.aspx?ReportID=" & oNodeSql("ReportID").sValue
                    oTree.sData = sUrlParams & "$;$CustomReportPrintChoice_" & oNodeSql("ReportID").sValue & "$;$0"
                    oTree.sImage = oClientInfo.sWebPageRoot & "/images/tasks/task_main_1.gif"
                    oNodes.Add(oTree, "", -1, -1)
                    oNodeSql.MoveNext()
                End While
                oNodeSql.Close()
            End If

        Catch ex As Exception
            ' Errors are only logged, so a failure leaves whatever nodes were already added.
            oClientInfo.LogSysEvent("error in sys.print.menutree.ISysEvents2_OnBefore:" & ex.Message)
        End Try

    End Sub

End Class

''' <summary>
''' Holds one report's settings and renders them; call gbNew, optionally set sReportParamsXML, then
''' call fsHTML.
''' </summary>
Public Class Print
    Private moDynamic As Sys.Tools.DynamicObject
    Private moClientinfo As ClientInfo


    ''' <summary>
    ''' Created on first use, so the ID properties work even before gbNew runs, returning whatever
    ''' lProp gives on an empty object.
    ''' </summary>
    Public ReadOnly Property oMember() As Sys.Tools.DynamicObject
        Get
            If moDynamic Is Nothing Then moDynamic = New Sys.Tools.DynamicObject
            Return moDynamic
        End Get
    End Property

    ''' <summary>
    ''' Resets the stored values and then records ID, type and form. For Report or DataView (aliases
    ''' SQL and UserDataView included) with no form given, FormID comes from tdCustomReports. Always
    ''' returns True.
    ''' </summary>
    Public Function gbNew(ByVal oClientInfo As ClientInfo, ByVal lID As Integer, Optional ByVal lFormID As Integer = 0, Optional ByVal lPrintType As DataFunctions.wfDesignModeEnum = DataFunctions.wfDesignModeEnum.Report) As Boolean

        mbClear()
        oMember.Prop("ReportID") = lID
        oMember.Prop("PrintType") = CInt(lPrintType)
        If (lPrintType = DataFunctions.wfDesignModeEnum.Report Or lPrintType = DataFunctions.wfDesignModeEnum.DataView) And lFormID = 0 Then
            lFormID = glGetDBValue(oClientInfo, "FormID", "tdCustomReports", "ReportID=" & lID, 0, PublicEnums.wfEnumDataSources.eDatabase2)
        End If
        oMember.Prop("FormID") = lFormID


        gbNew = True

    End Function
    Public ReadOnly Property lID() As Integer
        Get
            Return oMember.lProp("ReportID")
        End Get
    End Property

    Public ReadOnly Property lFormID() As Integer
        Get
            Return oMember.lProp("FormID")
        End Get
    End Property

    Public ReadOnly Property lPrintType() As DataFunctions.wfDesignModeEnum
        Get
            Return oMember.lProp("PrintType")
        End Get
    End Property

    ''' <summary>
    ''' Stores the client, pushes any report parameters, then copies the HTML built for this
    ''' report's ID, form and type into a new FastString.
    ''' </summary>
    Public Function fsHTML(ByVal oClientinfo As ClientInfo) As Sys.Tools.FastString
        Dim fsResult As Sys.Tools.FastString
        Dim oOrder As Print

        fsResult = New Sys.Tools.FastString
        oOrder = Me
        moClientinfo = oClientinfo

        ' Runs after moClientinfo is assigned, because the client value is written through that
        ' client.
        mbSetReportParams()

        fsResult.bAppend(DataFunctions.gfsGetOrderHTML(moClientinfo, oOrder.lID, oOrder.lFormID, oOrder.lPrintType, False, 100).sString)

        Return fsResult

    End Function

    Private Function mbClear() As Boolean
        ' The existing object is cleared rather than replaced, so references from oMember stay
        ' valid.
        If moDynamic Is Nothing = False Then moDynamic.gbClear()
        mbClear = True
    End Function

    ''' <summary>
    ''' XML text set by the caller before fsHTML; when empty, no client value is written.
    ''' </summary>
    Public sReportParamsXML As String
    Private Function mbSetReportParams() As Boolean
        ' Returns False (the default) when there is no XML, otherwise the result of storing it as
        ' "ReportParams".
        If sReportParamsXML <> "" Then mbSetReportParams = ClientValues.gbSetClientValue(moClientinfo, "ReportParams", sReportParamsXML)
    End Function

End Class
