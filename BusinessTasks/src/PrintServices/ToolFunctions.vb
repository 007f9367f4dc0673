Imports dorrador.Sys.Data

Namespace Global.dorrador.BusinessTasks.PrintServices

    ''' <summary>
    ''' The print batch queue: a batch (tsPrintBatches) collects print jobs (tsPrintBatch), each
    ''' described by a &lt;Call&gt;&lt;Params&gt;...&lt;/Params&gt;&lt;/Call&gt; document that the
    ''' server print reads.
    ''' </summary>
    Public Class ToolFunctions

        ''' <summary>
        ''' Opens a new batch of the batch type and returns its ID.
        ''' </summary>
        Public Shared Function glGetNewPrintBatchID(ByVal oClientInfo As ClientInfo, ByVal sBatchDesc As String, ByVal lBatchTypeID As Integer) As Integer
            Dim lBatchID As Integer

            lBatchID = RecordID.glGetNextRecordID(oClientInfo, "tsPrintBatches")
            BTDataAccess.glExecute(oClientInfo, "INSERT INTO tsPrintBatches (BatchID, BatchDesc, BatchTypeID, CreationUser, CreationDate) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                   lBatchID, sBatchDesc, lBatchTypeID, oClientInfo.oClientProperties.sCurrentUser, Date.Now)
            Return lBatchID
        End Function

        ''' <summary>
        ''' Queues one print job into the batch named by the document's BatchID and returns the
        ''' new entry's ID (0 when the document names no batch).
        ''' </summary>
        Public Shared Function gnAddBatchData(ByVal oClientInfo As ClientInfo, ByVal lBatchTypeID As Integer, ByVal oXml As dorrador.Sys.Xml.XmlDocument) As Integer
            Dim oNode As dorrador.Sys.Xml.XmlNode
            Dim lBatchID As Integer
            Dim lBatchDataID As Integer

            oNode = oXml.selectSingleNode("//BatchID")
            If oNode Is Nothing Then Return 0
            Integer.TryParse(oNode.text, lBatchID)
            If lBatchID = 0 Then Return 0
            lBatchDataID = RecordID.glGetNextRecordID(oClientInfo, "tsPrintBatch")
            BTDataAccess.glExecute(oClientInfo, "INSERT INTO tsPrintBatch (BatchDataID, BatchID, BatchTypeID, Parameter, CreationUser, CreationDate) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                                   lBatchDataID, lBatchID, lBatchTypeID, oXml.xml, oClientInfo.oClientProperties.sCurrentUser, Date.Now)
            Return lBatchDataID
        End Function


        ''' <summary>
        ''' The print forms (";"-separated form IDs) of a record of the given kind: for "Sales"/"SalesOrders"
        ''' the forms of the sales order's order type (tdSalesOrderTypes.PrintForms), for "Purchase"/
        ''' "PurchaseOrders" those of the purchase order's type (tdPurchaseOrderTypes.PrintForms), for
        ''' "Reminder" those of the reminder's level (tdReminderLevels.PrintForms); "" when none are set.
        ''' </summary>
        Public Shared Function gsGetFormsToPrint(ByVal oClientInfo As ClientInfo, ByVal sRecordID As String, ByVal sType As String) As String
            Dim sSQL As String
            Select Case If(sType, "").ToLowerInvariant()
                Case "sales", "salesorders"
                    sSQL = "SELECT t.PrintForms FROM tdSalesOrders s INNER JOIN tdSalesOrderTypes t ON s.OrderType = t.OrderType WHERE s.OrderID=@p0"
                Case "purchase", "purchaseorders"
                    sSQL = "SELECT t.PrintForms FROM tdPurchaseOrders s INNER JOIN tdPurchaseOrderTypes t ON s.OrderType = t.OrderType WHERE s.OrderID=@p0"
                Case "reminder"
                    sSQL = "SELECT l.PrintForms FROM tdReminderResults r INNER JOIN tdReminderLevels l ON r.LevelID = l.LevelID WHERE r.ReminderID=@p0"
                Case Else
                    Return ""
            End Select
            Return Sys.Tools.DataTypeFunctions.gsCStr(DataParams.gvntGetParamValue(oClientInfo, sSQL, glDataSourceCustomer, "", Sys.Tools.DataTypeFunctions.glCInt(sRecordID)))
        End Function

        ''' <summary>
        ''' Tells the batch type's commit task (tsPrintBatchTypes.BatchCommitPage) that something happened
        ''' to a print job (sCommand, e.g. "BatchDataPrinted"): the after-event sCommand of that task is
        ''' raised with the job's BatchDataID and BatchTypeID, and the handlers registered for it do the
        ''' work. False when the type has no commit task.
        ''' </summary>
        Public Shared Function gbCallBatchCommitTask(ByVal oClientInfo As ClientInfo, ByVal sBatchDataID As String, ByVal sBatchTypeID As String, ByVal sCommand As String) As Boolean
            Dim sTask As String = Sys.Tools.DataTypeFunctions.gsCStr(DataParams.gvntGetParamValue(oClientInfo, "SELECT BatchCommitPage FROM tsPrintBatchTypes WHERE BatchTypeID=@p0", Global.dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceDefault, "", Sys.Tools.DataTypeFunctions.glCInt(sBatchTypeID)))
            If sTask = "" Then Return False
            Dim oParam As New Sys.Tools.DynamicObject
            oParam.Prop("BatchDataID") = Sys.Tools.DataTypeFunctions.glCInt(sBatchDataID)
            oParam.Prop("BatchTypeID") = Sys.Tools.DataTypeFunctions.glCInt(sBatchTypeID)
            Return Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, sTask, sCommand, sBatchDataID, oParam)
        End Function

    End Class

End Namespace
