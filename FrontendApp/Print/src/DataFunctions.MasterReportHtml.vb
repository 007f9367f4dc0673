' Builds one HTML document for a set of print entries. For each entry it reads the form's page
' size, margins and parameters from tdPrintForms, resolves a background document link, and renders
' the form's sections in Sequence order through a DataFunctions instance inside nested page
' tables. Only the first entry writes the html head and body opening, so all entries share one
' FastString and must be handled in order. Page numbers go into $ActReportPage$ placeholders as
' each entry is rendered, and $MAXPAGES$ is replaced once the whole document is complete.
Option Strict Off
Option Explicit On

Imports System.Globalization
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.ClientValues
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.ErrMessages
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Langue
Imports dorrador.Sys.Langue.LangueFunctions
Imports dorrador.Sys.Main.SysEvents
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.DimFunctions
Imports dorrador.Sys.Permission.Functions
Imports dorrador.Sys.Tools.ErrMessages
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.File.Attachment
Imports dorrador.Asp.Writer
Imports dorrador.Sys.Document.DocDocumentsT
Imports dorrador.Sys.Tools.FileFunctions
Imports dorrador.Sys.Tools.FileFunctionsEx
Imports dorrador.Sys.Data.ClientInfoT
Imports dorrador.Sys.Fields
Imports dorrador.Sys.SearchValues
Imports dorrador.Sys.Data.FieldFunctions
Imports dorrador.Sys.Tools

Partial Public Class DataFunctions

  ''' <summary>
  ''' If oPrintOutput is empty, no html, head or body opening is written, and the result holds only
  ''' the closing body tag, the object element and the closing html tag.
  ''' </summary>
  Public Shared Function gfsGetMasterReportHTML(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal oPrintOutput As PrintOutput, ByVal bPreview As Boolean, Optional lZoom As Integer = 100) As Sys.Tools.FastString

    Dim sMyHTML As New Sys.Tools.FastString
    ' A zoom outside 10 to 100 is replaced by 100, so 150 or 5 both render at 100%.
    If 10 <= lZoom And lZoom <= 100 Then
    Else
      lZoom = 100
    End If
    Dim iCount As Integer
    Dim FormID As Integer
    Dim lCounter As Integer
    ' Page counting and height stripping both search the section HTML for this exact marker text,
    ' which is 42 characters long.
    Const sTagAddLine As String = "<!--  ######## Open Main Table ####### -->"
    Dim lPos As Integer
    Dim oDF As DataFunctions
    Dim oRS As Sys.Data.Recordset
    Dim sPrintSectionHTML As String
    Dim sID As String
    Dim sOrderID As String
    Dim sPageDisplayParams As String
    Dim sSize As String
    Dim sHeight As String = ""
    Dim sWidth As String = ""
    Dim sUoM As String = ""
    Dim sLeftMargin As String
    Dim sTopMargin As String
    Dim sHtml As String
    Dim sShowPreview As String = ""
    Dim sDocBackground As String
    Dim sMargins As String
    Dim sParams As String
    Dim bDocPrint As Boolean
    Dim sDocID As String ''Document
    Dim sBackground As String
    Dim btest As Integer
    Dim lHeightPos As Integer

    oDF = New DataFunctions
    sHtml = ""
    Dim sDSQL As String
    sID = "Report"
    If bPreview = True Then sShowPreview = "True"

    ' iCount is set once here and never reset, so page numbers run on from one print entry into
    ' the next.
    iCount = 1
    For Each oPrint As Print In oPrintOutput
      lCounter = lCounter + 1
      FormID = oPrint.lFormID

      sOrderID = gsCStr(oPrint.lID)
      sPageDisplayParams = gsGetDBValue(oClientInfo, "PageDisplayParams", "tdPrintForms", "FormID=" & FormID, "", wfEnumDataSources.wfDataSourceMain)

      'form height and width, unit cm
      sUoM = "cm"
      ' PageSize is split on ';' with the width at index 1 and the height at index 2, and decimal
      ' commas become dots for CSS; for example, ";21,0;29,7" gives 21.0cm and 29.7cm.
      sSize = Split(gsGetDBValue(oClientInfo, "PageSize", "tdPrintForms", "FormID=" & FormID, "", wfEnumDataSources.wfDataSourceMain), ";")(1)
      sWidth = Replace(sSize, ",", ".", True) & sUoM
      sHeight = Replace(Split(gsGetDBValue(oClientInfo, "PageSize", "tdPrintForms", "FormID=" & FormID, "", wfEnumDataSources.wfDataSourceMain), ";")(2), ",", ".", True) & sUoM
      '0=lOffsetLeft ..... 4=Uom
      sMargins = gsGetDBValue(oClientInfo, "Margins", "tdPrintForms", "FormID=" & FormID, "", wfEnumDataSources.wfDataSourceMain)
      ' Margins needs five fields: left, right, top, bottom, then the unit at index 4, so
      ' sTopMargin holds the right margin and sRightMargin the top one.
      Dim sUoMMargin As String = Split(sMargins, ";")(4)
      sLeftMargin = Replace(Split(sMargins, ";")(0) & sUoMMargin, ",", ".", True)
      sTopMargin = Replace(Split(sMargins, ";")(1) & sUoMMargin, ",", ".", True)
      Dim sRightMargin As String = Replace(Split(sMargins, ";")(2) & sUoMMargin, ",", ".", True)
      Dim sBottomMargin As String = Replace(Split(sMargins, ";")(3) & sUoMMargin, ",", ".", True)
      Dim sClientHeight As String = CDbl(Replace(sSize, ".", CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator, True)) - CDbl(Replace(Left(sLeftMargin, Len(sLeftMargin) - 2), ".", CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator, True)) - CDbl(Replace(Left(sTopMargin, Len(sTopMargin) - 2), ".", CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator, True)) & sUoM

      ' The current form is stored in the client values before any of its sections are rendered.
      gbSetClientValue(oClientInfo, "CurrentPrintForm", FormID)

      If lCounter = 1 Then sMyHTML.bAppend("<html>")
      sDSQL = "SELECT * FROM  tdPrintFormsSettings  WHERE FormID=" & FormID & " ORDER BY Sequence"
      oRS = grsGetDBRecordsetDirect(oClientInfo, sDSQL)
      sParams = gsGetDBValue(oClientInfo, "Params", "tdPrintForms", "FormID=" & FormID, "", wfEnumDataSources.wfDataSourceMain)
      bDocPrint = False
      sDocBackground = ToolFunctions.gsGetTagValue(sParams, "DocPrint")
      ' Only the exact text -1 in the DocPrint tag turns on the document background.
      If sDocBackground = "-1" Then bDocPrint = True
      sDocID = ""
      sDocID = ToolFunctions.gsGetTagValue(sParams, "DocID")

      ' A background link is built only when DocID is set and either DocPrint is on or this is a
      ' preview; otherwise BACKGROUND gets an empty quoted value.
      If (sDocID <> "" And bDocPrint = True) Or (sShowPreview = "True" And sDocID <> "") Then
        sBackground = "'" + gsGetDocumentLink(oClientInfo, False, glCInt(sDocID), False, "", "_blank") + "'"
      Else
        sBackground = "''"

      End If
      'Raise Event
      '############################################################################
      Dim oRaiseParams As New Sys.Tools.DynamicObject()
      oRaiseParams.Prop("OrderID") = sOrderID
      oRaiseParams.Prop("FormID") = FormID
      oRaiseParams.Prop("DocLink") = sBackground
      oRaiseParams.Prop("DataSourceType") = sID
      ' Handlers of the PrintBackgroundImage event may overwrite DocLink. The new value is written
      ' unquoted into BACKGROUND=, so it must carry its own quotes, as the default value does.
      gbRaiseBeforeEventObject(oClientInfo, "Order", "PrintBackgroundImage", sOrderID, oRaiseParams)

      If sBackground <> oRaiseParams.sProp("DocLink", "") Then
        sBackground = oRaiseParams.sProp("DocLink", "")
      End If
      oRaiseParams = Nothing
      '#######################################################################################


      If lCounter = 1 Then
        sMyHTML.bAppend("<head>")

        sMyHTML.bAppend("<link REL='stylesheet' TYPE='text/css' HREF='../../../css/wfStyleDefault.css'>" +
          "<link REL='stylesheet' TYPE='text/css' HREF='../../../css/wfStyleDialogTable.css'>" +
          "<LINK rel='stylesheet' type='text/css' href='wfstylePrintVariants.css'>")

        sMyHTML.bAppend("<style media='print'>" +
                        "TD.PageBreak{BORDER-BOTTOM: white 2px dashed;}" +
                        "</style>" +
                        "<style media='screen'>" +
                        "TD.PageBreak{BORDER-BOTTOM: gray 2px dashed;}" +
                        "</style>")

        sMyHTML.bAppend("</head>")
        sMyHTML.bAppend("<body LEFTMARGIN='0' TOPMARGIN='0'  oncontextmenu='return false;' STYLE='zoom:" & lZoom & "%;width:" & sWidth & ";height:" & sHeight & "'>")

      End If

      ' When PageDisplayParams is ">1", the whole outer table for this entry is hidden.
      sMyHTML.bAppend("<table " & IIf(sPageDisplayParams = ">1", "style='display:none'", "") & IIf(bPreview, " BGColor='gray'", "") & " style='width:" & sWidth & ";1height:" & sHeight & "' CELLSPACING=0 CELLPADDING=0>")

      sMyHTML.bAppend("<tr 1style='height:10%'>")
      ' Because of the swapped names, padding-right gets Margins index 1 and padding-top gets
      ' index 2, while the bottom padding is always 0.
      sMyHTML.bAppend("<TD style='height:*;width:100%;padding-left:" & sLeftMargin & ";padding-right:" & sTopMargin & ";padding-top:" & sRightMargin & ";padding-bottom:0' align=top " & IIf(bPreview, "BGColor='#cccccc'", "") & ">")
      sMyHTML.bAppend("<table BACKGROUND=" & sBackground & " style='background-Repeat:no-repeat;' id='tblMain' bgcolor='white' width='100%' height='100%'>")
      'Set ReportParams
      gbSetClientValue(oClientInfo, "ReportParams", oPrint.sReportParamsXML)
      ' If gbInit fails, the entry still gets its empty table frame but no sections and no page
      ' numbering.
      If oDF.gbInit(oClientInfo, sID, glCInt(sOrderID), Nothing) = True Then

        While oRS.EOF = False
          sPrintSectionHTML = oDF.gsGetSectionHTML(oClientInfo, oRS.Item("MemberID").lValue, gsCStr(FormID), sShowPreview)
          sHtml = sHtml & "<tr><td>" & sPrintSectionHTML & "</td></tr>"
          oRS.MoveNext()
        End While

        'Number the pages: each main table marker starts a new page
        lPos = 0
        ' The first search starts at character 10. A marker placed right after the 8-character
        ' "<tr><td>" wrapper, at position 9, is therefore not counted.
        lPos = InStr(lPos + 10, sHtml, sTagAddLine, CompareMethod.Text)

        If lPos > 0 Then iCount = iCount + 1

        btest = Len(sHtml)
        ' Each pass looks for the next marker at least 50 characters past the previous one and
        ' fills every $ActReportPage$ still before it with the current iCount. Placeholders after
        ' the last marker found are left as they are.
        While lPos <> 0

          'Get TR Location---------------------------------------------------------------------------------------------------------------
          If btest > lPos + 50 Then
            lPos = InStr(lPos + 50, sHtml, sTagAddLine, CompareMethod.Text)

            ' For example, with markers found at 20 and 400, iCount becomes 2 at the first one,
            ' every placeholder before 400 becomes 2, and iCount then becomes 3.
            If lPos > 0 Then sHtml = Replace(Left(sHtml, lPos - 1), "$ActReportPage$", gsCStr(iCount), True) & Mid(sHtml, lPos)
          Else
            lPos = 0
          End If

          If lPos > 0 Then iCount = iCount + 1
        End While

        btest = Len(sHtml)
        lPos = 1

        ' The search starts at 51, so a marker in the first 50 characters keeps its height
        ' attributes.
        While lPos <> 0
          If btest > lPos + 50 Then
            lPos = InStr(lPos + 50, sHtml, sTagAddLine, CompareMethod.Text)
            'delete Height 
            If lPos > 0 Then
              lHeightPos = InStr(lPos, sHtml, "height", CompareMethod.Binary)
              If lHeightPos > 0 Then
                ' Only the word itself is cut, case-sensitively, from the first two occurrences at
                ' or after each marker. For example, height='100%' becomes ='100%'.
                sHtml = Left(sHtml, lHeightPos - 1) & Mid(sHtml, lHeightPos + 6)
              End If
              lHeightPos = InStr(lPos, sHtml, "height", CompareMethod.Binary)
              If lHeightPos > 0 Then
                sHtml = Left(sHtml, lHeightPos - 1) & Mid(sHtml, lHeightPos + 6)
              End If
            End If
          Else
            lPos = 0
          End If
        End While

        If sPageDisplayParams = ">1" Then
          ' With hidden display and no marker counted, the entry's section HTML is dropped
          ' entirely.
          If iCount = 1 Then sHtml = ""
          lPos = InStr(1, sHtml, "PAGE-BREAK-AFTER: always;", CompareMethod.Text)
          If lPos > 1 Then
            ' The 25 characters are the length of "PAGE-BREAK-AFTER: always;". Only the first
            ' occurrence is removed, and only when it does not start the string.
            sHtml = Left(sHtml, lPos - 1) & Mid(sHtml, lPos + 25)
          End If
        End If
        ' Only the last entry gets a filler row of 100% height after its sections.
        If lCounter = oPrintOutput.lCount Then sHtml &= "<TR height='100%'><TD width='*'>&nbsp;</TD></TR>"
        sMyHTML.bAppend(sHtml)

        sHtml = ""
      End If


      sMyHTML.bAppend("</table>")
      sMyHTML.bAppend("</TD>")
      sMyHTML.bAppend("</tr>")
      sMyHTML.bAppend("</table>")

    Next
    sMyHTML.bAppend("</body>")

    ' A zero-size ActiveX object element is added after the body.
    sMyHTML.bAppend("<object ID='WebBrowser1' NAME='WebBrowser1' WIDTH=0 HEIGHT=0 CLASSID='CLSID:8856F961-340A-11D0-A96B-00C04FD705A2'>")
    sMyHTML.bAppend("</object>")

    sMyHTML.bAppend("</html>")

    sHtml = sMyHTML.sString

    'Set the total page count
    sHtml = Replace(sHtml, "$MAXPAGES$", gsCStr(iCount), True)
    sMyHTML.bClear()
    ' The builder is cleared and refilled, so the returned FastString holds the text with the page
    ' total already replaced.
    sMyHTML.bAppend(sHtml)
    gfsGetMasterReportHTML = sMyHTML

  End Function
End Class
