' Stand-in for the external accounting program behind 011's AccInterface (plug-in assembly
' wfTransferAccountingStub, registered as application component "Stub" in tdTransferAccountingApps).
' It keeps what it receives - customers, suppliers, postings and their undo - in its own store, an
' XML file per division, and answers the open-items calls from that store.
Imports System.IO
Imports System.Globalization
Imports System.Xml
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports TA = dorrador.BusinessTasks.OpenItems.TransferAccounting

''' <summary>The open store of one division, handed to the caller as the transfer object.</summary>
Public Class LedgerTransfer
    Public lDivisionNr As Integer
    Public sFile As String
    Public oDoc As XmlDocument
End Class

''' <summary>
''' The accounting program's interface: bookings (item types 1 sales orders, 2 purchase orders) and
''' customer and supplier master data are taken over here (types 5, 6).
''' </summary>
Public Class AccInterface
    Implements TA.AccInterface, TA.AccInterface2

    Private Const msTypes As String = "1;2;5;6"

    Public Function goInitTransfer(ByVal oClientInfo As ClientInfo, ByVal lDivisionNr As Integer) As Object Implements TA.AccInterface.goInitTransfer
        Dim oTransfer As New LedgerTransfer
        Dim sFolder As String

        sFolder = DataTypeFunctions.gsCStr(DataParams.gvntGetParamValue(oClientInfo, "SELECT SettingValue FROM tdTransferAccountingSettings " & _
            "WHERE Setting='StubStoreFolder' AND DivisionNr=@p0", DataSources.wfDBDataSource, "", lDivisionNr))
        If sFolder = "" Then sFolder = Path.Combine(Path.GetTempPath(), "wfTransferAccountingStub")
        Directory.CreateDirectory(sFolder)

        oTransfer.lDivisionNr = lDivisionNr
        oTransfer.sFile = Path.Combine(sFolder, "ledger" & lDivisionNr & ".xml")
        oTransfer.oDoc = New XmlDocument
        If File.Exists(oTransfer.sFile) Then
            oTransfer.oDoc.Load(oTransfer.sFile)
        Else
            oTransfer.oDoc.LoadXml("<Ledger/>")
        End If
        Return oTransfer
    End Function

    ''' <summary>Notes the start of a transfer run (type, dates, batch) in the store.</summary>
    Public Function gbStartTransfer(ByVal oClientInfo As ClientInfo, ByVal oTransfer As Object, ByVal oProperties As DynamicObject, ByVal bFirstBatch As Boolean) As Boolean Implements TA.AccInterface.gbStartTransfer
        Dim oRun As XmlElement = mAdd(oTransfer, "Run")

        oRun.SetAttribute("TransferType", oProperties.lProp("TransferType", 0).ToString())
        oRun.SetAttribute("BatchID", oProperties.lProp("BatchID", 0).ToString())
        oRun.SetAttribute("First", If(bFirstBatch, "1", "0"))
        Return True
    End Function

    ''' <summary>Writes the store back; Nothing (the final close) has nothing left to write.</summary>
    Public Sub gCloseTransfer(ByVal oClientInfo As ClientInfo, ByVal oTransfer As Object) Implements TA.AccInterface.gCloseTransfer
        Dim oLedger As LedgerTransfer = TryCast(oTransfer, LedgerTransfer)

        If oLedger Is Nothing Then Exit Sub
        oLedger.oDoc.Save(oLedger.sFile)
    End Sub

    Public Function gbCheckTransferTypes(ByVal oClientInfo As ClientInfo, ByRef sTypes As String) As Boolean Implements TA.AccInterface.gbCheckTransferTypes
        sTypes = msTypes
        Return True
    End Function

    ''' <summary>
    ''' Books a sales order (debtor) or purchase order (creditor). The partner must have been taken
    ''' over before; sExternalID gets the posting number.
    ''' </summary>
    Public Function gbProcessTransfer(ByVal oClientInfo As ClientInfo, ByVal oTransfer As Object, ByVal lTransferID As Integer, ByRef sExternalID As String) As Boolean Implements TA.AccInterface.gbProcessTransfer
        Dim rs As Recordset
        Dim lItemType As Integer
        Dim sPartner As String
        Dim oPosting As XmlElement

        rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT ItemType, ItemID FROM tdTransferAccounting WHERE TransferID=@p0", DataSources.wfDBDataSource, lTransferID)
        If rs.EOF Then Return mbError(oClientInfo, "Übergabesatz nicht gefunden")
        lItemType = rs("ItemType").lValue
        If lItemType = 1 Then
            sPartner = "Customer"
            rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT OrderNumber, BookingDate, CustomerID AS PartnerID, OrderSum, CurrUnit FROM tdSalesOrders WHERE OrderID=@p0", DataSources.wfDBDataSource, rs("ItemID").lValue)
        ElseIf lItemType = 2 Then
            sPartner = "Supplier"
            rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT OrderNumber, BookingDate, SupplierID AS PartnerID, OrderSum, CurrUnit FROM tdPurchaseOrders WHERE OrderID=@p0", DataSources.wfDBDataSource, rs("ItemID").lValue)
        Else
            Return mbError(oClientInfo, "Belegart wird nicht übernommen: " & lItemType)
        End If
        If rs.EOF Then Return mbError(oClientInfo, "Beleg nicht gefunden")
        If mFind(oTransfer, sPartner, rs("PartnerID").lValue) Is Nothing Then
            Return mbError(oClientInfo, If(lItemType = 1, "Debitor", "Kreditor") & " " & rs("PartnerID").lValue & " ist nicht angelegt")
        End If

        sExternalID = "B" & (CType(oTransfer, LedgerTransfer).oDoc.DocumentElement.SelectNodes("Posting").Count + 1)
        oPosting = mAdd(oTransfer, "Posting")
        oPosting.SetAttribute("ID", sExternalID)
        oPosting.SetAttribute("TransferID", lTransferID.ToString())
        oPosting.SetAttribute(sPartner & "ID", rs("PartnerID").lValue.ToString())
        oPosting.SetAttribute("DocumentNr", rs("OrderNumber").sValue)
        oPosting.SetAttribute("Date", rs("BookingDate").dtValue.ToString("yyyy-MM-dd"))
        oPosting.SetAttribute("Amount", rs("OrderSum").cValue.ToString(CultureInfo.InvariantCulture))
        oPosting.SetAttribute("CurrUnit", rs("CurrUnit").sValue)
        oPosting.SetAttribute("Undone", "0")
        Return True
    End Function

    ''' <summary>Cancels the posting that batch item lBatchItemID made (its ExternalID).</summary>
    Public Function gbUndoProcess(ByVal oClientInfo As ClientInfo, ByVal oTransfer As Object, ByVal lBatchItemID As Integer) As Boolean Implements TA.AccInterface.gbUndoProcess
        Dim sID As String
        Dim oPosting As XmlElement

        sID = DataTypeFunctions.gsCStr(DataParams.gvntGetParamValue(oClientInfo, "SELECT ExternalID FROM tdTransferAccountingBatchItems WHERE BatchItemID=@p0", DataSources.wfDBDataSource, "", lBatchItemID))
        oPosting = CType(CType(oTransfer, LedgerTransfer).oDoc.DocumentElement.SelectSingleNode("Posting[@ID='" & sID.Replace("'", "") & "' and @Undone='0']"), XmlElement)
        If oPosting Is Nothing Then Return mbError(oClientInfo, "Buchung " & sID & " nicht gefunden")
        oPosting.SetAttribute("Undone", "1")
        Return True
    End Function

    Public Function gbTransferCustomer(ByVal oClientInfo As ClientInfo, ByVal oTransfer As Object, ByVal lCustomerID As Integer, ByRef sExternalID As String) As Boolean Implements TA.AccInterface.gbTransferCustomer
        Return mbTransferPartner(oClientInfo, oTransfer, "Customer", lCustomerID, sExternalID)
    End Function

    Public Function gbTransferSupplier(ByVal oClientInfo As ClientInfo, ByVal oTransfer As Object, ByVal lSupplierID As Integer, ByRef sExternalID As String) As Boolean Implements TA.AccInterface.gbTransferSupplier
        Return mbTransferPartner(oClientInfo, oTransfer, "Supplier", lSupplierID, sExternalID)
    End Function

    Public Function gsXmlGetOpenItemsCust(ByVal oClientInfo As ClientInfo, ByVal oTransfer As Object, ByVal lCustomerID As Integer) As String Implements TA.AccInterface.gsXmlGetOpenItemsCust
        Return msOpenItems(oTransfer, "Customer", lCustomerID)
    End Function

    Public Function gsXmlGetOpenItemsSupp(ByVal oClientInfo As ClientInfo, ByVal oTransfer As Object, ByVal lSupplierID As Integer) As String Implements TA.AccInterface2.gsXmlGetOpenItemsSupp
        Return msOpenItems(oTransfer, "Supplier", lSupplierID)
    End Function

    ' Takes over (or updates) a customer or supplier account from the ERP master data.
    Private Function mbTransferPartner(ByVal oClientInfo As ClientInfo, ByVal oTransfer As Object, ByVal sPartner As String, ByVal lID As Integer, ByRef sExternalID As String) As Boolean
        Dim rs As Recordset
        Dim oAccount As XmlElement

        rs = DataParams.grsGetParamRecordset(oClientInfo, "SELECT " & sPartner & "Number FROM td" & sPartner & "s WHERE " & sPartner & "ID=@p0", DataSources.wfDBDataSource, lID)
        If rs.EOF Then Return mbError(oClientInfo, sPartner & " " & lID & " nicht gefunden")
        oAccount = mFind(oTransfer, sPartner, lID)
        If oAccount Is Nothing Then
            oAccount = mAdd(oTransfer, sPartner)
            oAccount.SetAttribute("ID", lID.ToString())
        End If
        sExternalID = If(sPartner = "Customer", "D", "K") & rs(0).sValue
        oAccount.SetAttribute("Number", rs(0).sValue)
        oAccount.SetAttribute("Account", sExternalID)
        Return True
    End Function

    ' The partner's postings that are not undone, one open item with one sub item each.
    Private Function msOpenItems(ByVal oTransfer As Object, ByVal sPartner As String, ByVal lID As Integer) As String
        Dim oOut As New XmlDocument
        Dim oItem As XmlElement
        Dim oSub As XmlElement

        oOut.LoadXml("<OpenItems/>")
        For Each oPosting As XmlElement In CType(oTransfer, LedgerTransfer).oDoc.DocumentElement.SelectNodes("Posting[@" & sPartner & "ID='" & lID & "' and @Undone='0']")
            oItem = oOut.CreateElement("OpenItem")
            oOut.DocumentElement.AppendChild(oItem)
            mAddText(oItem, "Number", oPosting.GetAttribute("DocumentNr"))
            mAddText(oItem, "InitialDate", oPosting.GetAttribute("Date"))
            mAddText(oItem, "DocumentNr", oPosting.GetAttribute("DocumentNr"))
            mAddText(oItem, "DueDate", oPosting.GetAttribute("Date"))
            mAddText(oItem, "CurrUnit", oPosting.GetAttribute("CurrUnit"))
            mAddText(oItem, "SumInvoiced", msAmount(oPosting))
            mAddText(oItem, "SumPayed", "0")
            mAddText(oItem, "SumInvoicedInternal", msAmount(oPosting))
            mAddText(oItem, "SumPayedInternal", "0")
            oSub = oOut.CreateElement("SubItem")
            oItem.AppendChild(oSub)
            mAddText(oSub, "BookingID", oPosting.GetAttribute("ID").Substring(1))
            mAddText(oSub, "DocumentNr", oPosting.GetAttribute("DocumentNr"))
            mAddText(oSub, "DocumentDate", oPosting.GetAttribute("Date"))
            mAddText(oSub, "BookingDate", oPosting.GetAttribute("Date"))
            mAddText(oSub, "Invoiced", msAmount(oPosting))
            mAddText(oSub, "Payed", "0")
            mAddText(oSub, "InvoicedInternal", msAmount(oPosting))
            mAddText(oSub, "PayedInternal", "0")
        Next
        Return oOut.OuterXml
    End Function

    ' The stored amount as the ERP reads numbers: in its current culture.
    Private Shared Function msAmount(ByVal oPosting As XmlElement) As String
        Return Decimal.Parse(oPosting.GetAttribute("Amount"), CultureInfo.InvariantCulture).ToString(CultureInfo.CurrentCulture)
    End Function

    Private Shared Function mFind(ByVal oTransfer As Object, ByVal sElement As String, ByVal lID As Integer) As XmlElement
        Return CType(CType(oTransfer, LedgerTransfer).oDoc.DocumentElement.SelectSingleNode(sElement & "[@ID='" & lID & "']"), XmlElement)
    End Function

    Private Shared Function mAdd(ByVal oTransfer As Object, ByVal sElement As String) As XmlElement
        Dim oDoc As XmlDocument = CType(oTransfer, LedgerTransfer).oDoc
        Return CType(oDoc.DocumentElement.AppendChild(oDoc.CreateElement(sElement)), XmlElement)
    End Function

    Private Shared Sub mAddText(ByVal oParent As XmlElement, ByVal sName As String, ByVal sText As String)
        oParent.AppendChild(oParent.OwnerDocument.CreateElement(sName)).InnerText = sText
    End Sub

    Private Shared Function mbError(ByVal oClientInfo As ClientInfo, ByVal sText As String) As Boolean
        oClientInfo.oErrors.bAdd(sText)
        Return False
    End Function

End Class
