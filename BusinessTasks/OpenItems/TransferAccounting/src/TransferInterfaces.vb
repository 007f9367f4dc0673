' Defines the contract an accounting connector implements for transfers. goInitTransfer returns an
' untyped object, which every other member taking oTransfer receives back and which gCloseTransfer
' takes at the end. Results such as external IDs come back through ByRef strings.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Public Interface AccInterface
    Function goInitTransfer(ByVal oClientInfo As ClientInfo, ByVal lDivisionNr As Integer) As Object
    Function gbStartTransfer(ByVal oClientInfo As ClientInfo, ByVal oTransfer As Object, ByVal oProperties As DynamicObject, ByVal bFirstBatch As Boolean) As Boolean
    Sub gCloseTransfer(ByVal oClientInfo As ClientInfo, ByVal oTransfer As Object)
    Function gbCheckTransferTypes(ByVal oClientInfo As ClientInfo, ByRef sTypes As String) As Boolean
    Function gbProcessTransfer(ByVal oClientInfo As ClientInfo, ByVal oTransfer As Object, ByVal lTransferID As Integer, ByRef sExternalID As String) As Boolean
    Function gbUndoProcess(ByVal oClientInfo As ClientInfo, ByVal oTransfer As Object, ByVal lBatchItemID As Integer) As Boolean
    Function gbTransferCustomer(ByVal oClientInfo As ClientInfo, ByVal oTransfer As Object, ByVal lCustomerID As Integer, ByRef sExternalID As String) As Boolean
    Function gbTransferSupplier(ByVal oClientInfo As ClientInfo, ByVal oTransfer As Object, ByVal lSupplierID As Integer, ByRef sExternalID As String) As Boolean
    Function gsXmlGetOpenItemsCust(ByVal oClientInfo As ClientInfo, ByVal oTransfer As Object, ByVal lCustomerID As Integer) As String
End Interface

''' <summary>
''' This interface carries only the supplier counterpart of gsXmlGetOpenItemsCust, so a connector
''' offers it by implementing both interfaces.
''' </summary>
Public Interface AccInterface2
    Function gsXmlGetOpenItemsSupp(ByVal oClientInfo As ClientInfo, ByVal oTransfer As Object, ByVal lSupplierID As Integer) As String
End Interface
