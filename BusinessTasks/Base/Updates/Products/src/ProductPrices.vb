' Two edit-form update handlers implement the base update interface and react to the saving of a
' product record. Each one loads the new form values as XML and acts only when a master-page
' record ID field in that XML equals the record being saved. ProductPrices passes the raw value
' XML to the price-list price update and then flags the update for reload. ProductValuation
' compares the new values against the original values, and only if something relevant changed does
' it continue. It then writes stock-info rows for the current division and for division 0, sets
' valuation prices, stores stock settings on the product, adds a missing stock unit and resets or
' sets the product lock.
Imports dorrador.BusinessTasks.Stock
Imports dorrador.FrontendApp
Imports dorrador.Sys
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.PublicEnums

Public Class ProductPrices
  Implements dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate

  ''' <summary>
  ''' Returns False, the Boolean default on Exit Function, when the value XML cannot be parsed or
  ''' the price update fails. A parse error is written only as a system event and is not added to
  ''' oErrors.
  ''' </summary>
  Private Shadows Function gbBaseUpdate(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal oUpdate As BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo) As Boolean Implements BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate.gbBaseUpdate
    Dim oValues As New Sys.Xml.XmlDocument
    Dim sTmp As String
    Dim sProductID As String

    If Not oValues.loadXML(oUpdate.sXmlNewValues) Then
      oClientInfo.LogSysEvent("UpdateProductPrices: error parsing Values: " & oValues.parseError.reason)
      Exit Function
    End If
    ' From here on, a runtime error such as reading .text from a missing node moves execution to
    ' the next statement instead of leaving the method.
    On Error Resume Next
    sTmp = oValues.documentElement.selectSingleNode("//txtXmlMasterPageRecordID4").text
    ' The update only belongs to this handler when the form's record ID field matches the saved
    ' record. For example, field "17" with sRecordID "17" proceeds, while a mismatch returns True
    ' and changes nothing.
    If sTmp <> oUpdate.sRecordID Then Return True
    sProductID = oUpdate.sRecordID
    ' For a record that is being created, sRecordID is empty, so the ID assigned to the new record
    ' is used instead.
    If sProductID = "" Then sProductID = oUpdate.sNewRecordID
    ' sProductID must convert to an integer, because CInt is applied to it. The whole new-values
    ' XML goes to the price update, which reads its own fields from it.
    If Not dorrador.FrontendApp.AspSalesTools.PriceListPricesT.gbUpdateProductPrices(oClientInfo,
                                                    CInt(sProductID), oUpdate.sXmlNewValues) Then Exit Function
    ' Reload is requested only after the price update reported success.
    oUpdate.bReload = True
    Return True
  End Function
End Class

Public Class ProductValuation
  Implements dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate

  ''' <summary>
  ''' Works in stages: parse the new and original XML, gate on the record ID, detect changes field
  ''' by field, then write data. The writes go first to tdProductStockInfo (division rows, then
  ''' valuation prices), then to tdProducts, then the stock unit, then the lock. A failed step adds
  ''' a translated message carrying its own step number to oErrors and returns False, so later steps
  ''' do not run.
  ''' </summary>
  Private Shadows Function gbBaseUpdate(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal oUpdate As BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo) As Boolean Implements BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate.gbBaseUpdate
    Dim bUpdate As Boolean
    Dim dCalcPurchasePrice As Decimal
    Dim dCalcPurchasePrice2 As Decimal
    Dim dCalcPurchasePriceDiv As Decimal
    Dim dCalcPurchasePrice2Div As Decimal
    Dim lProductID As Integer
    Dim sQuery As String
    Dim sRevenueBase As String
    Dim nodeCombValuation As Sys.Xml.XmlNode
    Dim nodeAllowNegative As Sys.Xml.XmlNode
    Dim nodeStockUnit As Sys.Xml.XmlNode
    Dim nodeStockWithDrawalType As Sys.Xml.XmlNode
    Dim nodeStockWithDrawalProcedure As Sys.Xml.XmlNode
    Dim nodeDivisionDependency As Sys.Xml.XmlNode
    Dim nodeLockTypes As Sys.Xml.XmlNode
    Dim nodeComboRevenueBase As Sys.Xml.XmlNode
    Dim nodeValReplaceMeanPurchasePrice As Sys.Xml.XmlNode
    Dim nodeCalcPurchasePrice As Sys.Xml.XmlNode
    Dim nodeCalcPurchasePriceDiv As Sys.Xml.XmlNode
    Dim nodeCalcPurchasePrice2 As Sys.Xml.XmlNode
    Dim nodeCalcPurchasePrice2Div As Sys.Xml.XmlNode
    Dim nodeOrigCalcPurchasePrice As Sys.Xml.XmlNode
    Dim nodeOrigCalcPurchasePriceDiv As Sys.Xml.XmlNode
    Dim nodeOrigCalcPurchasePrice2 As Sys.Xml.XmlNode
    Dim nodeOrigCalcPurchasePrice2Div As Sys.Xml.XmlNode
    Dim nodeMainWarehouse As Sys.Xml.XmlNode
    Dim nodeMainWarehouseDiv As Sys.Xml.XmlNode
    Dim XmlDocAsInsert As New Sys.Xml.XmlDocument
    Dim XmlDocValues As New Sys.Xml.XmlDocument
    Dim sReplaceNull As String
    Dim nodeCboRevenueBase As Sys.Xml.XmlNode
    Dim nodeReplaceMeanPurchasePrice As Sys.Xml.XmlNode
    Dim nodeMainWarehouse2 As Sys.Xml.XmlNode
    Dim nodeMainWarehouseDiv2 As Sys.Xml.XmlNode
    Dim rs As Sys.Data.Recordset
    Dim sWhere, sSql, sTmp As String
    Dim sMainWarehouse, sMainWarehouseDiv, sReplaceMeanPurchasePrice, sFields As String
    Dim sEditName As String
    Dim sXmlNewValues As String
    Dim sXmlOrigValues As String

    sMainWarehouse = ""
    sMainWarehouseDiv = ""
    sReplaceMeanPurchasePrice = ""
    Dim lWithDrawalType As Integer

    sEditName = oUpdate.sEditName
    ' The string ID is converted implicitly to Integer. An empty or zero ID falls back to the new
    ' record's ID.
    If oUpdate.sRecordID <> "" Then lProductID = oUpdate.sRecordID
    If lProductID = 0 Then lProductID = oUpdate.sNewRecordID()
    sXmlNewValues = oUpdate.sXmlNewValues
    sXmlOrigValues = oUpdate.sXmlOrigValues

    ' XmlDocValues holds the submitted values and XmlDocAsInsert the values as originally loaded;
    ' every change check below compares the two.
    If Not XmlDocValues.loadXML(sXmlNewValues) Then
      sTmp = Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten (ProductValuation-1) !")
      oClientInfo.oErrors.bAdd(0, sTmp, "")
      Exit Function
    End If
    If Not XmlDocAsInsert.loadXML(sXmlOrigValues) Then
      sTmp = Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten (ProductValuation-2)!")
      oClientInfo.oErrors.bAdd(0, sTmp, "")
      Exit Function
    End If
    ' After this, a missing node no longer aborts the method; the statement that touches it is
    ' skipped instead.
    On Error Resume Next
    sTmp = XmlDocValues.documentElement.selectSingleNode("//txtXmlMasterPageRecordID7").text
    ' Same gate as in ProductPrices, using this page's own record ID field.
    If sTmp <> oUpdate.sRecordID Then Return True
    nodeCombValuation = XmlDocValues.selectSingleNode("//txtCombValuation")

    ' Without the valuation field, the form did not contain this page, so the method reports
    ' success without touching data.
    If nodeCombValuation Is Nothing = True Then Return True
    nodeAllowNegative = XmlDocValues.selectSingleNode("//cboAllowNegative")
    nodeStockUnit = XmlDocValues.selectSingleNode("//cboStockUnit")
    nodeStockWithDrawalType = XmlDocValues.selectSingleNode("//cboStockWithDrawalType")
    nodeStockWithDrawalProcedure = XmlDocValues.selectSingleNode("//cboStockWithDrawalProcedure")
    nodeDivisionDependency = XmlDocValues.selectSingleNode("//chkDivisionDependency")
    nodeLockTypes = XmlDocValues.selectSingleNode("//cboLockTypes")
    Dim nodeCboAllowNegative As Sys.Xml.XmlNode = XmlDocAsInsert.selectSingleNode("//cboAllowNegative")
    Dim nodeCboStockUnit As Sys.Xml.XmlNode = XmlDocAsInsert.selectSingleNode("//cboStockUnit")
    Dim nodeCboStockWithDrawalType As Sys.Xml.XmlNode = XmlDocAsInsert.selectSingleNode("//cboStockWithDrawalType")
    Dim nodeCboStockWithDrawalProcedure As Sys.Xml.XmlNode = XmlDocAsInsert.selectSingleNode("//cboStockWithDrawalProcedure")
    Dim nodeChkDivisionDependency As Sys.Xml.XmlNode = XmlDocAsInsert.selectSingleNode("//chkDivisionDependency")
    Dim nodeCboLockTypes As Sys.Xml.XmlNode = XmlDocAsInsert.selectSingleNode("//cboLockTypes")

    ' Each check below only sets bUpdate, so one differing field is enough to make the writes
    ' happen. For the stock unit, a node missing on either side counts as a change.
    If nodeAllowNegative.text <> nodeCboAllowNegative.text Then bUpdate = True
    If nodeStockUnit Is Nothing Or nodeCboStockUnit Is Nothing Then
      bUpdate = True
    Else
      If nodeStockUnit.text <> nodeCboStockUnit.text Then bUpdate = True
    End If

    If nodeStockWithDrawalType.text <> nodeCboStockWithDrawalType.text Then bUpdate = True
    ' Withdrawal procedure presence is compared on both sides. A node present in only one document
    ' counts as a change, and both missing counts as none.
    If nodeStockWithDrawalProcedure Is Nothing Then
      If nodeCboStockWithDrawalProcedure Is Nothing = False Then bUpdate = True
    Else
      If nodeCboStockWithDrawalProcedure Is Nothing = False Then
        If nodeStockWithDrawalProcedure.text <> nodeCboStockWithDrawalProcedure.text Then bUpdate = True
      Else
        bUpdate = True
      End If
    End If
    If nodeDivisionDependency.text <> nodeChkDivisionDependency.text Then bUpdate = True
    If nodeLockTypes.text <> nodeCboLockTypes.text Then bUpdate = True
    'ValuationPricelist
    nodeComboRevenueBase = XmlDocValues.selectSingleNode("//cboRevenueBase")
    nodeDivisionDependency = XmlDocValues.selectSingleNode("//chkDivisionDependency")
    nodeValReplaceMeanPurchasePrice = XmlDocValues.selectSingleNode("//cboReplaceMeanPurchasePrice")
    nodeCalcPurchasePrice = XmlDocValues.selectSingleNode("//txtCalcPurchasePrice")
    nodeCalcPurchasePriceDiv = XmlDocValues.selectSingleNode("//txtCalcPurchasePriceDiv")
    nodeCalcPurchasePrice2 = XmlDocValues.selectSingleNode("//txtCalcPurchasePrice2")
    nodeCalcPurchasePrice2Div = XmlDocValues.selectSingleNode("//txtCalcPurchasePrice2Div")
    nodeMainWarehouse = XmlDocValues.selectSingleNode("//txtMainWarehouse")
    nodeMainWarehouseDiv = XmlDocValues.selectSingleNode("//txtMainWarehouseDiv")

    nodeCboRevenueBase = XmlDocAsInsert.selectSingleNode("//cboRevenueBase")
    nodeChkDivisionDependency = XmlDocAsInsert.selectSingleNode("//chkDivisionDependency")
    nodeReplaceMeanPurchasePrice = XmlDocAsInsert.selectSingleNode("//cboReplaceMeanPurchasePrice")
    nodeOrigCalcPurchasePrice = XmlDocAsInsert.selectSingleNode("//txtCalcPurchasePrice")
    nodeOrigCalcPurchasePriceDiv = XmlDocAsInsert.selectSingleNode("//txtCalcPurchasePriceDiv")
    nodeOrigCalcPurchasePrice2 = XmlDocAsInsert.selectSingleNode("//txtCalcPurchasePrice2")
    nodeOrigCalcPurchasePrice2Div = XmlDocAsInsert.selectSingleNode("//txtCalcPurchasePrice2Div")
    nodeMainWarehouse2 = XmlDocAsInsert.selectSingleNode("//txtMainWarehouse")
    nodeMainWarehouseDiv2 = XmlDocAsInsert.selectSingleNode("//txtMainWarehouseDiv")

    ' A revenue base of "9" on either side always forces the update, even when unchanged, so the
    ' supplier price fetched for case "9" below is applied again on each save.
    If nodeComboRevenueBase.text <> nodeCboRevenueBase.text Or
        nodeComboRevenueBase.text = "9" Or nodeCboRevenueBase.text = "9" Then bUpdate = True
    If nodeReplaceMeanPurchasePrice.text <> nodeValReplaceMeanPurchasePrice.text Then bUpdate = True
    If nodeCalcPurchasePrice.text <> nodeOrigCalcPurchasePrice.text Then bUpdate = True
    If nodeCalcPurchasePriceDiv.text <> nodeOrigCalcPurchasePriceDiv.text Then bUpdate = True
    If nodeCalcPurchasePrice2.text <> nodeOrigCalcPurchasePrice2.text Then bUpdate = True
    If nodeCalcPurchasePrice2Div.text <> nodeOrigCalcPurchasePrice2Div.text Then bUpdate = True

    ' Warehouse nodes follow the same presence rule as the withdrawal procedure: a change when the
    ' texts differ or when only one side has the node.
    If nodeMainWarehouse Is Nothing = False And nodeMainWarehouse2 Is Nothing = False Then
      If nodeMainWarehouse.text <> nodeMainWarehouse2.text Then
        bUpdate = True
      End If
    Else
      If nodeMainWarehouse Is Nothing = True And nodeMainWarehouse2 Is Nothing = True Then
        ' just in case
      Else
        bUpdate = True
      End If
    End If
    If nodeMainWarehouseDiv Is Nothing = False And
    nodeMainWarehouseDiv2 Is Nothing = False Then
      If nodeMainWarehouseDiv.text <> nodeMainWarehouseDiv2.text Then
        bUpdate = True
      End If
    Else
      If nodeMainWarehouseDiv Is Nothing = True And nodeMainWarehouseDiv2 Is Nothing = True Then
        ' just in case
      Else
        bUpdate = True
      End If
    End If
    ' The stored ReplaceNullValuation setting is read from the database rather than the form, and
    ' it drives the second valuation pass further down.
    sReplaceNull = DataMethods.gsGetDBValue(oClientInfo, "ReplaceNullValuation", "tdProducts", "ProductID=" & lProductID, , PublicEnums.wfEnumDataSources.wfRecordSource)
    If sReplaceNull = "9" Then bUpdate = True

    ' Nothing relevant changed, so no database write is made.
    If Not bUpdate Then Return True

    ' Insert template: $1$ (product) is filled once here, while $2$ to $5$ are filled separately
    ' for each division row. VariantID is fixed at 0.
    sQuery = "Insert into tdProductStockInfo(ProductID,DivisionNr,CalcPurchasePrice,MainWarehouse,VariantID,CalcPurchasePrice2) " &
                "Values($1$,$2$,$3$,$4$,0,$5$)"
    sQuery = Sys.Tools.StringFunctions.Replace(sQuery, "$1$", lProductID)
    ' Node texts are converted implicitly to Decimal.
    dCalcPurchasePrice = nodeCalcPurchasePrice.text()
    dCalcPurchasePriceDiv = nodeCalcPurchasePriceDiv.text()
    dCalcPurchasePrice2 = nodeCalcPurchasePrice2.text()
    dCalcPurchasePrice2Div = nodeCalcPurchasePrice2Div.text()
    ' An empty warehouse becomes the SQL literal null, otherwise glCInt's integer, e.g. "12"
    ' becomes "12". A missing node leaves "", which keeps the column out of the UPDATE and makes
    ' the INSERT write null.
    If Not nodeMainWarehouse Is Nothing Then
      sMainWarehouse = nodeMainWarehouse.text
      If sMainWarehouse = "" Then
        sMainWarehouse = "null"
      Else
        sMainWarehouse = CStr(Tools.DataTypeFunctions.glCInt(sMainWarehouse))
      End If
    End If
    If Not nodeMainWarehouseDiv Is Nothing Then
      sMainWarehouseDiv = nodeMainWarehouseDiv.text
      If sMainWarehouseDiv = "" Then
        sMainWarehouseDiv = "null"
      Else
        sMainWarehouseDiv = CStr(Tools.DataTypeFunctions.glCInt(sMainWarehouseDiv))
      End If
    End If
    sFields = "CalcPurchasePrice=" & Sys.Tools.DataTypeFunctions.Str((dCalcPurchasePrice))
    sFields = sFields & ",CalcPurchasePrice2=" & Sys.Tools.DataTypeFunctions.Str((dCalcPurchasePrice2))
    ' Without a warehouse node, MainWarehouse on this division's row keeps its stored value.
    If Not sMainWarehouse = "" Then
      sFields = sFields & ",MainWarehouse=" & sMainWarehouse
    End If
    sWhere = "ProductID=" & lProductID & " AND DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr & " AND VariantID=0"
    ' Update-then-insert: when no row for this product, current division and variant 0 was
    ' updated, the row is created from the template.
    If glDBUpdate(oClientInfo, "tdProductStockInfo", sFields, sWhere) = 0 Then
      sSql = Sys.Tools.StringFunctions.Replace(sQuery, "$2$", oClientInfo.oClientProperties.lDivisionNr)
      sSql = Sys.Tools.StringFunctions.Replace(sSql, "$3$", Sys.Tools.DataTypeFunctions.Str((dCalcPurchasePrice)))
      sSql = Sys.Tools.StringFunctions.Replace(sSql, "$5$", Sys.Tools.DataTypeFunctions.Str((dCalcPurchasePrice2)))
      If sMainWarehouse = "" Then
        sSql = Sys.Tools.StringFunctions.Replace(sSql, "$4$", "null")
      Else
        sSql = Sys.Tools.StringFunctions.Replace(sSql, "$4$", sMainWarehouse)
      End If

      If glDBExecute(oClientInfo, sSql) = 0 Then
        sTmp = Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten (ProductValuation-3)!")
        oClientInfo.oErrors.bAdd(0, sTmp, "")
        Exit Function
      End If
    End If

    ' The division-0 row receives the separate "Div" price and warehouse values, with the same
    ' update-then-insert pattern.
    sFields = "CalcPurchasePrice=" & Sys.Tools.DataTypeFunctions.Str((dCalcPurchasePriceDiv))
    sFields = sFields & ",CalcPurchasePrice2=" & Sys.Tools.DataTypeFunctions.Str((dCalcPurchasePrice2Div))
    If Not sMainWarehouseDiv = "" Then
      sFields = sFields & ",MainWarehouse=" & sMainWarehouseDiv
    End If

    sWhere = "ProductID=" & lProductID & " AND DivisionNr=0 AND VariantID=0"
    If glDBUpdate(oClientInfo, "tdProductStockInfo", sFields, sWhere) = 0 Then
      sSql = Sys.Tools.StringFunctions.Replace(sQuery, "$2$", 0)
      sSql = Sys.Tools.StringFunctions.Replace(sSql, "$3$", Sys.Tools.DataTypeFunctions.Str((dCalcPurchasePriceDiv)))
      sSql = Sys.Tools.StringFunctions.Replace(sSql, "$5$", Sys.Tools.DataTypeFunctions.Str((dCalcPurchasePrice2Div)))
      If sMainWarehouseDiv = "" Then
        sSql = Sys.Tools.StringFunctions.Replace(sSql, "$4$", "null")
      Else
        sSql = Sys.Tools.StringFunctions.Replace(sSql, "$4$", sMainWarehouseDiv)
      End If

      If glDBExecute(oClientInfo, sSql) = 0 Then
        sTmp = Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten (ProductValuation-4)!")
        oClientInfo.oErrors.bAdd(0, sTmp, "")
        Exit Function
      End If
    End If

    ' The revenue base chooses which price column of tdProductStockInfo feeds ValuationPrice; the
    ' value is a column name, so each row copies its own column. Case "9" instead inserts a
    ' numeric literal from the supplier price. "0", or any unlisted value, leaves the string empty
    ' and gives ValuationPrice = 0.
    sRevenueBase = nodeComboRevenueBase.text
    Select Case sRevenueBase
      Case "0"
      Case "1"
        sReplaceMeanPurchasePrice = "MeanPurchasePrice"
      Case "2"
        sReplaceMeanPurchasePrice = "AverageStockPrice"
      Case "3"
        sReplaceMeanPurchasePrice = "LastPurchasePrice"
      Case "4"
        sReplaceMeanPurchasePrice = "AveragePurchasePrice"
      Case "5"
        sReplaceMeanPurchasePrice = "CalcPurchasePrice"
      Case "8"
        sReplaceMeanPurchasePrice = "CalcPurchasePrice2"
      Case "6"
        sReplaceMeanPurchasePrice = "AverageManufacturingPrice"
      Case "7"
        sReplaceMeanPurchasePrice = "LastManufacturingPrice"
      Case "9"
        sReplaceMeanPurchasePrice = Sys.Tools.DataTypeFunctions.Str((StockValuation.Valuation.gcGetSupplierPrice(oClientInfo, lProductID)))
    End Select

    If sReplaceMeanPurchasePrice = "" Then
      sFields = "ValuationPrice = 0"
    Else
      sFields = "ValuationPrice = " & sReplaceMeanPurchasePrice
    End If
    ' The filter has only the product ID, so this update reaches every division and variant row of
    ' the product.
    sWhere = "ProductID= " & lProductID
    If glDBUpdate(oClientInfo, "tdProductStockInfo", sFields, sWhere) = 0 Then
      sTmp = Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten (ProductValuation-5)!")
      oClientInfo.oErrors.bAdd(0, sTmp, "")
      Exit Function
    End If

    ' Second pass driven by the stored ReplaceNullValuation. The Case Else clears the string;
    ' otherwise the column chosen by the first Select would be applied again here.
    Select Case sReplaceNull
      Case "1"
        sReplaceMeanPurchasePrice = "MeanPurchasePrice"
      Case "2"
        sReplaceMeanPurchasePrice = "AverageStockPrice"
      Case "3"
        sReplaceMeanPurchasePrice = "LastPurchasePrice"
      Case "4"
        sReplaceMeanPurchasePrice = "AveragePurchasePrice"
      Case "5"
        sReplaceMeanPurchasePrice = "CalcPurchasePrice"
      Case "8"
        sReplaceMeanPurchasePrice = "CalcPurchasePrice2"
      Case "6"
        sReplaceMeanPurchasePrice = "AverageManufacturingPrice"
      Case "7"
        sReplaceMeanPurchasePrice = "LastManufacturingPrice"
      Case "9"
        sReplaceMeanPurchasePrice = Sys.Tools.DataTypeFunctions.Str((StockValuation.Valuation.gcGetSupplierPrice(oClientInfo, lProductID)))
      Case Else
        sReplaceMeanPurchasePrice = ""
    End Select
    If sReplaceMeanPurchasePrice <> "" Then
      sReplaceMeanPurchasePrice = "ValuationPrice = " & sReplaceMeanPurchasePrice
      ' Only rows still at ValuationPrice 0 after the first pass are filled from the fallback
      ' column. The update's result is not checked.
      glDBUpdate(oClientInfo, "tdProductStockInfo", sReplaceMeanPurchasePrice, sWhere & " AND ValuationPrice = 0")
    End If

    ' The withdrawal type text is converted implicitly to Integer and written to the product row
    ' below.
    lWithDrawalType = XmlDocValues.selectSingleNode("//cboStockWithDrawalType").text

    ' The product's Stock is copied from its division-0, variant-0 stock-info row through a
    ' subquery; $1$ is replaced further down.
    sFields = "Stock=(select Stock from tdProductStockInfo where ProductID=$1$ AND " &
              "DivisionNr = 0 and VariantID=0)"
    ' AllowNegative is written only when a value was submitted, so an empty combo keeps the stored
    ' value.
    If nodeAllowNegative.text <> "" Then
      sFields = sFields & ",AllowNegative=" & Tools.DataTypeFunctions.glCInt(nodeAllowNegative.text)
    End If
    If Not nodeStockUnit Is Nothing Then
      sFields = sFields & ",StockUnit=" & DataTools.gsStr2Sql(nodeStockUnit.text)
    Else
      sFields = sFields & ",StockUnit=NULL"
    End If
    sFields = sFields & ",StockWithDrawalType=" & lWithDrawalType
    ' Withdrawal type 2 always stores procedure 0, whatever the procedure combo holds.
    If XmlDocValues.selectSingleNode("//cboStockWithDrawalType").text = 2 Then
      sFields = sFields & ",StockWithDrawalProcedure=0"
    Else
      sFields = sFields & ",StockWithDrawalProcedure=" & Tools.DataTypeFunctions.glCInt(nodeStockWithDrawalProcedure.text)
    End If
    sFields = sFields & ",DivisionDependency=" & Tools.DataTypeFunctions.glCInt(nodeDivisionDependency.text())
    ' LockTypes is written only when the lock type changed. An empty choice stores null.
    If Not nodeCboLockTypes.text = nodeLockTypes.text Then
      If nodeLockTypes.text <> "" Then
        sFields = sFields & ",LockTypes=" & Tools.DataTypeFunctions.glCInt(nodeLockTypes.text())
      Else
        sFields = sFields & ",LockTypes=null"
      End If
    End If

    ' The same $1$ placeholder is replaced in both the field list and the filter.
    sWhere = "ProductID=$1$"
    sFields = Sys.Tools.StringFunctions.Replace(sFields, "$1$", lProductID)
    sWhere = Sys.Tools.StringFunctions.Replace(sWhere, "$1$", lProductID)
    If glDBUpdate(oClientInfo, "tdProducts", sFields, sWhere) = 0 Then
      sTmp = Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern aufgetreten (ProductValuation-6)!")
      oClientInfo.oErrors.bAdd(0, sTmp, "")
      Exit Function
    End If
    ' The product row is read back after the update, so the stock unit check sees the value just
    ' stored.
    rs = DataMethods.grsGetDBRecordset(oClientInfo, "ProductID,BaseUnit,BaseDecimals,MainSupplier,StockUnit",
                                       "tdProducts", "ProductID=" & lProductID, , , PublicEnums.wfEnumDataSources.wfRecordSource)
    mbCheckProductUnit(oClientInfo, rs, rs.Fields("StockUnit").sValue)

    'Sperre
    If Not nodeCboLockTypes.text = nodeLockTypes.text Then
      If Not dorrador.BusinessTasks.Stock.StockLock.StockLock.gbResetLock(oClientInfo, lProductID, "Products") Then
        sTmp = Dictionary.gsTranslate(oClientInfo, "Fehler beim Löschen der Artikelsperre")
        oClientInfo.oErrors.bAdd(0, sTmp, "")
        Exit Function
      End If

      ' Lock type 0 only clears the lock. Any other type sets a lock only if its MovementExclusion
      ' value is non-empty.
      If Tools.DataTypeFunctions.glCInt((nodeLockTypes.text)) = 0 Then
      Else
        sFields = DataMethods.gsGetDBValue(oClientInfo, "MovementExclusion", "tdProductLockTypes",
                                                   "LockID=" & Tools.DataTypeFunctions.glCInt((nodeLockTypes.text)))
        If sFields <> "" Then
          Dim sLockProductNo As String = DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts",
                                                   "ProductID=" & lProductID)
          ' The product number is passed as both the from and the to value, so the lock covers
          ' just this product.
          If dorrador.BusinessTasks.Stock.StockLock.StockLock.glSetLock(oClientInfo, lProductID, "Products", sFields, 0, sLockProductNo, sLockProductNo, "*") = 0 Then
            sTmp = Dictionary.gsTranslate(oClientInfo, "Fehler beim Setzen der Artikelsperre")
            oClientInfo.oErrors.bAdd(0, sTmp, "")
            Exit Function
          End If
        End If
      End If
    End If

    ' All steps finished; the edit counts as saved.
    Return True

  End Function


  ''' <summary>
  ''' Makes sure the product's stock unit has a tdProductUnits row. It returns True without writing
  ''' when the unit is DB-null, empty, equal to the base unit or already present. Otherwise it
  ''' inserts the unit with conversion 1 and the base decimals, and returns True only if exactly one
  ''' row was affected.
  ''' </summary>
  Private Function mbCheckProductUnit(oClientInfo As ClientInfo,
                                    rs As Sys.Data.Recordset,
                                    sUnit As String) As Boolean
    Dim sSql As String
    Try
      ' The result starts as True, so each early exit below counts as success.
      mbCheckProductUnit = True

      If Sys.Tools.DataTypeFunctions.IsDBNull(sUnit) Then Exit Function
      If sUnit = "" Then Exit Function
      If sUnit = rs.Fields("BaseUnit").sValue Then Exit Function

      If DataMethods.gbDBExists(oClientInfo, "Unit", "tdProductUnits",
        "ProductID=" & rs.Fields("ProductID").lValue & " AND Unit=" & DataTools.gsStr2Sql(sUnit)) Then Exit Function
      sSql = "INSERT INTO tdProductUnits(ProductID,Unit,UnitConversion,UnitDecimals) VALUES (" &
        rs.Fields("ProductID").lValue & "," & DataTools.gsStr2Sql(sUnit) & ",1," & rs.Fields("BaseDecimals").lValue & ")"
      mbCheckProductUnit = (1 = DataMethods2.glDBExecute(oClientInfo, sSql))

    Catch ex As Exception
      mbCheckProductUnit = False
      ' Any exception is rethrown as wfAppException with the method name prefixed to the message.
      Throw New Sys.Tools.wfAppException("mbCheckProductUnit:" & ex.Message)
    End Try
  End Function

End Class
