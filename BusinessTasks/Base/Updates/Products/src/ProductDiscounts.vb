''' <summary>
''' Applies product discount changes from an update's new-values XML, but only for the master page
''' record, by passing them to the discount list's gbUpdateProductDiscounts. It reports False on a
''' parse or write failure. On success it returns True and flags the update for reload.
''' </summary>
Public Class ProductDiscounts
  Implements dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
Private Function gbBaseUpdate(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo,
                                ByVal oUpdate As dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo) _
    As Boolean Implements dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate.gbBaseUpdate
    Dim oXml As New Sys.Xml.XmlDocument
    Dim bResult As Boolean
    Dim sEntityID As String
    Dim sRecordId As String

    'XML einlesen
    If Not oXml.loadXML(oUpdate.sXmlNewValues) Then
      oClientInfo.LogSysEvent("UpdateProductDiscounts: error parsing Values: " & oXml.parseError.reason)
      ' gbBaseUpdate has not been assigned yet, so this returns False.
      Return gbBaseUpdate
    End If

    'Daten einspielen
    On Error Resume Next

    'Detection for Multirow functionality: check for masterpage record
    sEntityID = oXml.documentElement.selectSingleNode("//txtXmlMasterPageRecordID5").text
    ' On a mismatch, this row is not the master page record, so it reports success without writing
    ' any discounts.
    If sEntityID <> oUpdate.sRecordID Then
      gbBaseUpdate = True
      Return gbBaseUpdate
    End If

    'changed the method of detection the id:
    sRecordId = oUpdate.sRecordID
    ' Falls back to sNewRecordID when sRecordID is empty.
    If sRecordId = "" Then sRecordId = oUpdate.sNewRecordID

    bResult = dorrador.FrontendApp.AspSalesTools.DiscountListDiscT.gbUpdateProductDiscounts(
      oClientInfo,
      sRecordId,
      oUpdate.sXmlNewValues)

    If Not bResult Then
      ' gbBaseUpdate is still unassigned here, so a failed discount write returns False.
      Return gbBaseUpdate
    End If

    ' A reload is requested only after the discounts were written successfully.
    oUpdate.bReload = True
    gbBaseUpdate = True
    Return gbBaseUpdate
  End Function

End Class
