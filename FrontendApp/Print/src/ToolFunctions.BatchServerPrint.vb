' Turns queued print-batch rows into server print files and supports the server print workflow
' around them. glConvertBatchToServerprint walks the rows of one batch and renders each order to
' HTML. For each row it writes the print file and its info file, stamps the row as printed and
' advances the order state. gbGetNewPrintFile and gSetFileSubmitted work as a pair: the first
' hands out one unsubmitted web print file and writes a per-user marker property that blocks
' further hand-outs, and the second marks the file submitted, clears the marker and deletes the
' stored document. The remaining helpers read and write "Name:value;" strings, strip markup or
' dollar-delimited codes from text, and pass form and section work on to the print services layer.
#Region "imports"
#End Region

Partial Public Class ToolFunctions



#Region "Public Methods"

  ''' <summary>
  ''' Returns how many batch rows were converted; rows with bad data are skipped and not counted.
  ''' With bOnlyNotPrinted, rows that already have a DatePrinted are left out, so a row that failed
  ''' stays eligible for a later run. Any error caught by the outer handler ends the whole loop and
  ''' is logged; the function then returns 0, dropping the count of rows already done.
  ''' </summary>
  Public Shared Function glConvertBatchToServerprint(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lBatchID As Integer, Optional ByVal bOnlyNotPrinted As Boolean = True) As Integer

    Try
      Dim rsBatch As Sys.Data.Recordset
      Dim sSql As String
      Dim sOrderType As String
      Dim sFormID As String
      Dim sOrderID As String
      Dim sServerPrintPath As String
      Dim bErrorInData As Boolean
      Dim oXML As Sys.Xml.XmlDocument
      Dim sFileName As String
      Dim bServerPrintPDF As Boolean
      Dim sReportHead As String
      Dim sBufferHead As Sys.Tools.FastString
      Dim lConvertCount As Integer
      Dim sPrinterPath As String
      Dim lPageWidth As Decimal
      Dim lPageHeigth As Decimal
      Dim sPageSize As String
      Dim sPageWidth As String
      Dim sPageHeigth As String




      sReportHead = ""
      sSql = "SELECT * FROM tsPrintBatch " &
             "  JOIN tsPrintBatches ON tsPrintBatch.BatchID= tsPrintBatches.BatchID " &
      " WHERE tsPrintBatches.BatchID=" & lBatchID

      If bOnlyNotPrinted Then
        sSql = sSql & " AND tsPrintBatch.DatePrinted is NULL"
      End If

      rsBatch = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql)


      Do While Not rsBatch.EOF

        oXML = New Sys.Xml.XmlDocument
        bErrorInData = False
        ' The PDF flag is reread for every row and copied into the session cache under
        ' AspPrint/Mode/Pdf as -1 or 0, so the session mode follows the general property for each
        ' rendered row.
        bServerPrintPDF = Sys.Tools.DataTypeFunctions.gbCBool(Sys.Main.GeneralProperties.gvntGetGeneralProperty(oClientInfo, "ServerPrintPDF"))

        If bServerPrintPDF Then
          oClientInfo.oSessionCache.gbSetValue("AspPrint", "Mode", "Pdf", -1)
        Else
          oClientInfo.oSessionCache.gbSetValue("AspPrint", "Mode", "Pdf", 0)
        End If


        Try
          ' loadXML reports malformed XML by returning False, not by throwing.
          If Not oXML.loadXML(rsBatch("Parameter").sValue) Then Throw New Exception(oXML.parseError.reason)
        Catch ex As Exception
          oClientInfo.LogSysEvent("Error converting Batchprint Data to server print file, file was not created ,BatchDataID:" & rsBatch("BatchDataID").lValue)
          bErrorInData = True
        End Try
        ' A row without readable parameters is skipped, and the next row is converted.
        If bErrorInData Then
          rsBatch.MoveNext()
          Continue Do
        End If

        ' The parameter XML must hold OrderType, FormID and RecordID nodes; RecordID is the order
        ' ID used both for rendering and for the order state update further down.
        sOrderType = oXML.selectSingleNode("//OrderType").text
        sFormID = oXML.selectSingleNode("//FormID").text
        sOrderID = oXML.selectSingleNode("//RecordID").text

        sBufferHead = DataFunctions.gfsGetOrderHTML(oClientInfo, Sys.Tools.DataTypeFunctions.glCInt(sOrderID), Sys.Tools.DataTypeFunctions.glCInt(sFormID), sOrderType, False, 100, 0D, 0D, 0D, 0D)
        sReportHead = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "PageDisplayParams", "tdPrintForms", "FormID=" & Sys.Tools.DataTypeFunctions.glCInt(sFormID), "", Sys.Data.PublicEnums.wfEnumDataSources.DB_Readonly)
        ' When the form's PageDisplayParams is exactly ">1", the rendered HTML must contain the
        ' Open Main Table marker. Without it the row counts as bad data and gets no file, no
        ' DatePrinted and no state change.
        If Sys.Tools.StringFunctions.InStr(1, sBufferHead.sString, "<!--  ######## Open Main Table ####### -->", True) = 0 And sReportHead = ">1" Then
          bErrorInData = True
        End If


        If Not bErrorInData Then

          ' With the marker present, one page-break style is altered. Left keeps everything
          ' through position lPos+8 and Mid resumes at lPos+10, so the character at lPos+9 is
          ' dropped. lPos points at the s of style, so that character is the E of PAGE, and
          ' "style='PAGE-BREAK-BEFORE" becomes "style='PAG-BREAK-BEFORE". BEFORE is searched
          ' first; AFTER is used only when no BEFORE is found.
          If Sys.Tools.StringFunctions.InStr(1, sBufferHead.sString, "<!--  ######## Open Main Table ####### -->", True) > 0 And sReportHead = ">1" Then
            Dim sBuffer As String = sBufferHead.sString

            sBufferHead.bClear()
            Dim lPos As Integer = Sys.Tools.StringFunctions.InStr(1, sBuffer, "style='PAGE-BREAK-BEFORE", True)
            If lPos <= 0 Then
              lPos = Sys.Tools.StringFunctions.InStr(1, sBuffer, "style='PAGE-BREAK-AFTER", True)
            End If
            sBufferHead.bAppend(Sys.Tools.StringFunctions.Left(sBuffer, lPos + 8))
            sBufferHead.bAppend(Sys.Tools.StringFunctions.Mid(sBuffer, lPos + 10))
          End If

          sServerPrintPath = Sys.Tools.DataTypeFunctions.gsCStr(Sys.Main.GeneralProperties.gvntGetGeneralProperty(oClientInfo, "ServerPrintPath"))
          ' HTML mode writes ServerPrintX.htm with page dimensions 0 and 0; PDF mode passes the
          ' width and height read from the form.
          If bServerPrintPDF = False Then
            sFileName = gsCreateServerPrintFile(oClientInfo, sBufferHead, "ServerPrintX.htm", sServerPrintPath, True, False, 0D, 0D)
          Else

            sPageSize = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "PageSize", "tdPrintForms", "FormID=" & Sys.Tools.DataTypeFunctions.glCInt(sFormID), "", Sys.Data.PublicEnums.wfEnumDataSources.DB_Readonly)

            ' PageSize is split on ";" and the zero-based fields 1 and 2 are taken as height and
            ' width, so "x;29.7;21" gives height 29.7 and width 21. A value with fewer than three
            ' fields raises an index error that the outer handler catches, ending the batch.
            sPageHeigth = Sys.Tools.StringFunctions.Split(sPageSize, ";")(1)
            sPageWidth = Sys.Tools.StringFunctions.Split(sPageSize, ";")(2)

            ' The stored numbers are adjusted to the thread culture's decimal sign before
            ' conversion. For de-DE, "29.7" becomes "29,7"; for de-CH, "29,7" becomes "29.7";
            ' other cultures convert the text unchanged.
            If Threading.Thread.CurrentThread.CurrentCulture.Name = "de-DE" Then
              lPageHeigth = Sys.Tools.DataTypeFunctions.gcCCur(Sys.Tools.StringFunctions.Replace(sPageHeigth, ".", ",", True))
              lPageWidth = Sys.Tools.DataTypeFunctions.gcCCur(Sys.Tools.StringFunctions.Replace(sPageWidth, ".", ",", True))
            ElseIf Threading.Thread.CurrentThread.CurrentCulture.Name = "de-CH" Then
              lPageHeigth = Sys.Tools.DataTypeFunctions.gcCCur(Sys.Tools.StringFunctions.Replace(sPageHeigth, ",", ".", True))
              lPageWidth = Sys.Tools.DataTypeFunctions.gcCCur(Sys.Tools.StringFunctions.Replace(sPageWidth, ",", ".", True))
            Else
              lPageHeigth = Sys.Tools.DataTypeFunctions.gcCCur(sPageHeigth)
              lPageWidth = Sys.Tools.DataTypeFunctions.gcCCur(sPageWidth)

            End If
            sFileName = gsCreateServerPrintFile(oClientInfo, sBufferHead, "ServerPrintX.htm", sServerPrintPath, True, True, lPageWidth, lPageHeigth)
          End If
          ' The printer is chosen by falling back in order: the row's own PrinterPath, then the
          ' printer set for the form, then the one returned for form ID 0.
          sPrinterPath = rsBatch("PrinterPath").sValue
          If sPrinterPath = "" Then
            sPrinterPath = PrintFormPrinter.msGetPrinterPath(oClientInfo, Sys.Tools.DataTypeFunctions.glCInt(sFormID), "")
          End If
          If sPrinterPath = "" Then
            sPrinterPath = PrintFormPrinter.msGetPrinterPath(oClientInfo, 0, "")
          End If


          ' The info file is created for the print file and the chosen printer, and its name is
          ' appended to sFileName after a ";".
          sFileName = sFileName & ";" & gsCreateServerPrintInfoFile(oClientInfo, sFileName, sPrinterPath, "")



          ' The row is stamped with today's date so that a bOnlyNotPrinted run will not convert it
          ' again. The batch type's BatchCommitPage is checked only when this update hits a row. A
          ' non-empty value without ".aspx" triggers the commit task with the event name
          ' BatchDataPrinted.
          sSql = "UPDATE tsPrintBatch" &
          " SET DatePrinted=" & Sys.Data.DataTools.gsDate2Sql(Date.Today) &
          " WHERE BatchDataID=" & rsBatch("BatchDataID").lValue
          If Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSql) > 0 Then
            Dim sPrintCommittedPage As String
            sPrintCommittedPage = Sys.Tools.StringFunctions.Trim(Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "BatchCommitPage", "tsPrintBatchTypes", "BatchTypeID=" & rsBatch("BatchTypeID").lValue, "", Sys.Data.PublicEnums.wfEnumDataSources.DB_Readonly))
            If Not sPrintCommittedPage = "" Then


              If Not Sys.Tools.StringFunctions.InStr(1, sPrintCommittedPage, ".aspx", True) = 0 Then

              Else
                BusinessTasks.PrintServices.ToolFunctions.gbCallBatchCommitTask(oClientInfo, rsBatch("BatchDataID").sValue, rsBatch("BatchTypeID").sValue, "BatchDataPrinted")
              End If
            End If
          End If

          ' Batch type 2 moves the sales order, and type 3 the purchase order, from OrderState 1
          ' to 3. Orders in any other state, and other batch types, are left as they are. This
          ' step runs even if the DatePrinted update touched no row.
          Select Case rsBatch("BatchTypeID").lValue
            Case 2
              If Sys.Data.DataMethods.glGetDBValue(oClientInfo, "OrderState", "tdSalesOrders", "OrderID=" & Sys.Tools.DataTypeFunctions.glCInt(sOrderID)) = 1 Then
                Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrders", "OrderState=" & 3, "OrderID=" & Sys.Tools.DataTypeFunctions.glCInt(sOrderID))
              End If

            Case 3
              If Sys.Data.DataMethods.glGetDBValue(oClientInfo, "OrderState", "tdPurchaseOrders", "OrderID=" & Sys.Tools.DataTypeFunctions.glCInt(sOrderID)) = 1 Then
                Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdPurchaseOrders", "OrderState=" & 3, "OrderID=" & Sys.Tools.DataTypeFunctions.glCInt(sOrderID))
              End If

          End Select

          ' Only rows that received a print file reach this count.
          lConvertCount += 1
        End If

        rsBatch.MoveNext()
      Loop

      Return lConvertCount

    Catch ex As Exception
      oClientInfo.LogSysEvent("wfPrintServices:gbConvertBatchToServerprint:" & Sys.Tools.StringFunctions.vbCrLf & ex.Message)
    End Try

  End Function


  ''' <summary>
  ''' Strips markup by scanning one character at a time after turning &amp;nbsp; into spaces. A &lt;
  ''' stops output and a &gt; restarts it without being copied, so
  ''' "&lt;b&gt;Hi&lt;/b&gt;&amp;nbsp;x" gives "Hi x". An unclosed &lt; drops everything after it,
  ''' and a stray &gt; outside a tag is removed. sHtml itself is not changed.
  ''' </summary>
  Public Shared Function msConvert2Plain(ByRef sHtml As String) As String
    Dim bAddText As Boolean
    Dim oMsgBuffer As Sys.Tools.FastString
    oMsgBuffer = New Sys.Tools.FastString
    Dim i As Integer
    Dim sChar As String
    Dim sWork As String

    sWork = Sys.Tools.StringFunctions.Replace(sHtml, "&nbsp;", " ")

    oMsgBuffer.bClear()
    bAddText = True

    For i = 1 To Sys.Tools.StringFunctions.Len(sWork)
      sChar = Sys.Tools.StringFunctions.Mid(sWork, i, 1)
      If sChar = "<" Then
        bAddText = False
      End If
      If sChar = ">" Then
        bAddText = True
      End If
      If bAddText = True And Not sChar = ">" Then
        oMsgBuffer.bAppend(sChar)
      End If


    Next


    Return oMsgBuffer.sString

  End Function

  ''' <summary>
  ''' Removes text enclosed in $ pairs, together with the $ signs. The first $ records lPos1 and
  ''' stops output, and the next $ at a different position restarts it, so "ab$x$cd" gives "abcd".
  ''' The scan stops after character 200 of the text (after the &amp;nbsp; replacement), so anything
  ''' beyond that is missing from the result. An unpaired $ drops the rest up to that limit.
  ''' </summary>
  Public Shared Function msRemoveDataCodes(ByRef sHtml As String) As String
    Dim bAddText As Boolean
    Dim oMsgBuffer As Sys.Tools.FastString
    oMsgBuffer = New Sys.Tools.FastString
    Dim i As Integer
    Dim sChar As String
    Dim sWork As String
    Dim lMaxRemoveLength As Integer = 200
    Dim lPos1 As Integer
    Dim lPos2 As Integer

    sWork = Sys.Tools.StringFunctions.Replace(sHtml, "&nbsp;", " ")

    oMsgBuffer.bClear()
    bAddText = True

    For i = 1 To Sys.Tools.StringFunctions.Len(sWork)
      sChar = Sys.Tools.StringFunctions.Mid(sWork, i, 1)
      If sChar = "$" And bAddText Then
        bAddText = False
        lPos1 = i
      End If
      If sChar = "$" And Not lPos1 = i Then

        lPos2 = i
        bAddText = True
      End If
      If bAddText = True And Not sChar = "$" Then
        oMsgBuffer.bAppend(sChar)
      End If
      If i >= lMaxRemoveLength Then
        Exit For
      End If


    Next


    Return oMsgBuffer.sString

  End Function

  ''' <summary>
  ''' Reads a value from a "Name:value;" list. The value starts one character after the name and
  ''' ends before the first ; found from the name onward. For "Width:12;Height:5;" and Height, the
  ''' name starts at 10, the value at 17 and the ; sits at 18, giving "5". An empty string or a name
  ''' that is not found returns "". The first occurrence of the name is used, wherever it appears.
  ''' </summary>
  Public Shared Function gsGetTagValue(ByVal sTagString As String, ByVal sValueName As String) As String

    Dim lPosStart As Integer
    Dim lPosEnd As Integer
    Dim lPosValue As Integer
    Dim lLength As Integer

    If sTagString = "" Then Return ""
    lPosStart = Sys.Tools.StringFunctions.InStr(1, sTagString, sValueName, False)

    If lPosStart = 0 Then Return ""

    lPosValue = lPosStart + Sys.Tools.StringFunctions.Len(sValueName) + 1
    lPosEnd = Sys.Tools.StringFunctions.InStr(lPosStart, sTagString, ";", False)

    lLength = lPosEnd - lPosValue

    Return (Sys.Tools.StringFunctions.Mid(sTagString, lPosValue, Math.Abs(lLength)))

  End Function

  ''' <summary>
  ''' Replaces the text between the separator after the name and the next ; with sValue, keeping the
  ''' ; and everything after it, so "Width:12;" set to 30 gives "Width:30;". A name that is not
  ''' found is appended as "Name:value;", which gsGetTagValue can read back.
  ''' </summary>
  Public Shared Function gsSetTagValue(ByVal sTagString As String, ByVal sValueName As String, ByRef sValue As String) As String

    Dim lPosStart As Integer
    Dim lPosEnd As Integer
    Dim lPosValue As Integer

    lPosStart = Sys.Tools.StringFunctions.InStr(1, sTagString, sValueName, False)

    If lPosStart <> 0 Then
      lPosValue = lPosStart + Sys.Tools.StringFunctions.Len(sValueName) + 1
      lPosEnd = Sys.Tools.StringFunctions.InStr(lPosStart, sTagString, ";", False)

      sTagString = Sys.Tools.StringFunctions.Left(sTagString, lPosValue - 1) & sValue & Sys.Tools.StringFunctions.Mid(sTagString, lPosEnd)

    Else
      sTagString = sTagString & sValueName & ":" & sValue & ";"

    End If
    Return sTagString

  End Function


  ''' <summary>
  ''' These form and section functions only pass their arguments on to BusinessTasks.PrintServices;
  ''' the Member calls map onto Section methods there.
  ''' </summary>
  Public Shared Function gnCreateNewForm(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sFormName As String, Optional ByVal sDesignType As String = "0") As Integer
    Return BusinessTasks.PrintServices.Form.gnCreateNewForm(oClientInfo, sFormName, sDesignType)
  End Function


  Public Shared Function gbFormSave(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sFormID As String, ByVal oXML As Sys.Xml.XmlDocument) As Boolean
    Return BusinessTasks.PrintServices.Form.gbFormSave(oClientInfo, sFormID, oXML)
  End Function

  Public Shared Function gnCreateNewMember(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sMemberName As String, ByVal sMemberTypeID As String) As Integer
    Return BusinessTasks.PrintServices.Section.glCreateNewSection(oClientInfo, sMemberName, sMemberTypeID)
  End Function

  Public Shared Function gbCheckSectionContent(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sMemberID As String, ByVal sDesignType As String) As Boolean
    Return BusinessTasks.PrintServices.Section.gbCheckSectionContent(oClientInfo, sMemberID, sDesignType)
  End Function

  Public Shared Function glGetNextMemberID(ByVal oClientInfo As Sys.Data.ClientInfo, Optional ByVal lDesignType As Integer = 0) As Integer
    Return BusinessTasks.PrintServices.Section.glGetNextSectionID(oClientInfo, lDesignType)
  End Function

  Public Shared Function gbSectionSave(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sFormID As String, ByVal sMemberID As String, ByVal oXML As Sys.Xml.XmlDocument) As Boolean
    Return BusinessTasks.PrintServices.Section.gbSectionSave(oClientInfo, sFormID, sMemberID, oXML)
  End Function

  Public Shared Function gbSectionImport(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sMemberID As String, ByVal oXML As Sys.Xml.XmlDocument) As Boolean
    Return BusinessTasks.PrintServices.Section.gbSectionImport(oClientInfo, sMemberID, oXML)
  End Function


  Public Shared Function gsSectionExport(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lMemberID As Integer) As String
    Return BusinessTasks.PrintServices.Section.gsSectionExport(oClientInfo, lMemberID)
  End Function

  Public Shared Function gsFormExport(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lFormID As Integer) As String
    Return BusinessTasks.PrintServices.Form.gsFormExport(oClientInfo, lFormID)
  End Function

  Public Shared Function gsGetSectionXML(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal sFormID As String, ByVal sMemberID As String) As String
    Return BusinessTasks.PrintServices.Section.gsGetSectionXML(oClientInfo, sFormID, sMemberID)
  End Function

  ''' <summary>
  ''' Both span helpers forward the span string unchanged; this one returns the text result and the
  ''' next returns a Decimal.
  ''' </summary>
  Friend Shared Function mnGetSpanSum(ByVal sSpanString As String) As String
    Return BusinessTasks.PrintServices.Section.gsGetSpanSumString(sSpanString)
  End Function

  Friend Shared Function mdGetSpanSumValue(ByVal sSpanString As String) As Decimal
    Return BusinessTasks.PrintServices.Section.gdGetSpanSumValue(sSpanString)
  End Function

  Public Shared Function gbFormImport(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal oXML As Sys.Xml.XmlDocument, Optional ByVal lFormID As Integer = 0, Optional ByVal bOverride As Boolean = False, Optional ByVal sNewFormDesc As String = "") As Boolean
    Return BusinessTasks.PrintServices.Form.gbFormImport(oClientInfo, oXML, lFormID, bOverride, sNewFormDesc)
  End Function


  ''' <summary>
  ''' Hands out at most one unsubmitted tsServerPrintWeb row per call and fills the ByRef outputs
  ''' only when it returns True. A tdGeneralProperties row named ServPrintTrans plus the current
  ''' user, for the current division, acts as a lock. While that row exists the function returns
  ''' False at once, and gSetFileSubmitted removes it. The row picked is whichever TOP 1 returns,
  ''' since no ordering is given.
  ''' </summary>
  Public Shared Function gbGetNewPrintFile(ByVal oClientInfo As Sys.Data.ClientInfo, ByRef sFileName As String, ByRef abyFileContent() As Byte, ByRef lFileID As Integer) As Boolean

    Dim bFileFound As Boolean = False
    Dim rsWebPrint As Sys.Data.Recordset
    Dim sSqlFilter As String
    Dim sSql As String
    Dim lDocumentID As Integer


    sSql = ""
    sSqlFilter = "Submitted=0"

    If Sys.Data.DataMethods.gbDBExists(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName=" & Sys.Data.DataTools.gsStr2Sql("ServPrintTrans" & oClientInfo.oClientProperties.sCurrentUser) & " AND DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr) Then
      Return False
    End If

    If Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tsServerPrintWeb", sSqlFilter) > 0 Then
      rsWebPrint = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 *", "tsServerPrintWeb", sSqlFilter)
      If Not rsWebPrint.EOF Then
        sFileName = Sys.Tools.DataTypeFunctions.gsCStr(rsWebPrint.Fields("FileName").sValue)
        lFileID = Sys.Tools.DataTypeFunctions.glCInt(rsWebPrint.Fields("FileID").lValue)
        lDocumentID = Sys.Tools.DataTypeFunctions.glCInt(rsWebPrint.Fields("DocumentID").lValue)

        Try
          'Added dumy Property to all oarralel calls to this funktion (on0ly one call allowed)

          sSql = "INSERT INTO tdGeneralProperties(PropertyName,FiscalYear,DivisionNr,PropertyValue) VALUES (" & Sys.Data.DataTools.gsStr2Sql("ServPrintTrans" & oClientInfo.oClientProperties.sCurrentUser) & ",0," & _
            oClientInfo.oClientProperties.lDivisionNr & "," & lFileID & ")"
          ' The lock row stores the handed-out FileID as its value. If the insert fails, the
          ' failure is only logged and the file is still returned.
          Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSql)


        Catch ex As Exception
          oClientInfo.LogSysEvent("ServerPrintTransfer-Error writing tdGeneralProperties:" & sSql)
        End Try


        ' Read permission on the document is added for the current client before its bytes are
        ' fetched.
        Sys.Document.DocPermissions.gbAddDocPermission(oClientInfo, lDocumentID, Sys.Permissions.Permissions.wfEnumPermissions.Read)
        abyFileContent = Sys.Document.DocStorage.galGetBinaryData(oClientInfo, lDocumentID)

        bFileFound = True

      End If
      rsWebPrint.Close()
    End If

    Return bFileFound


  End Function

  ''' <summary>
  ''' Completes a hand-out from gbGetNewPrintFile for the given FileID. The DocumentID is read first
  ''' because the document is deleted at the end. The row is then marked Submitted=1 and the current
  ''' user's ServPrintTrans lock for this division is removed, so the next gbGetNewPrintFile call
  ''' can return a file. The document is deleted only when a positive ID was found.
  ''' </summary>
  Public Shared Sub gSetFileSubmitted(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lFileID As Integer)

    Dim sSqlFilter As String
    Dim lDocumentID As Integer


    sSqlFilter = "FileID=" & lFileID
    lDocumentID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "DocumentID", "tsServerPrintWeb", sSqlFilter)

    Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tsServerPrintWeb", "Submitted=1", sSqlFilter)

    Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdGeneralProperties", "PropertyName=" & Sys.Data.DataTools.gsStr2Sql("ServPrintTrans" & oClientInfo.oClientProperties.sCurrentUser) & " AND DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr)

    If lDocumentID > 0 Then
      Sys.Document.DocDocumentsT.gbDeleteDocument(oClientInfo, lDocumentID)

    End If

  End Sub


#End Region

End Class
